using System.ServiceModel;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Polling controller service promoted as WCF service.
    /// </summary>
    [ServiceContract(
        Name = "PollingControllerService",
        Namespace = "http://schemas.valtemex.com/2009/07/collector")
    ]
    public interface IPollingControllerService
    {
        /// <summary>
        /// Executes the polling on entity immediately regardless to the configuration.
        /// </summary>
        /// <param name="entityIdentifier">Entity identifier.</param>
        /// <exception cref="System.ArgumentNullException">If <paramref name="entityIdentifier"/> is null, empty or whitespace.</exception>
        [OperationContract]
        void PollNow(string entityIdentifier);

        /// <summary>
        /// Executes the rediscovery on entity immediately regardless to the configuration.
        /// </summary>
        /// <param name="entityIdentifier">Entity identifier.</param>
        /// <exception cref="System.ArgumentNullException">If <paramref name="entityIdentifier"/> is null, empty or whitespace.</exception>
        [OperationContract]
        void RediscoverNow(string entityIdentifier);

        /// <summary>
        /// Directly executes the polling or rediscovery regardless to the scheduler and cleanup the scheduler to execute the work work again later.
        /// </summary>
        /// <param name="condition">The condition which polling description must fulfills to be executed now. <see cref="JobExecutionCondition.None"/> is handled as "execute all"</param>
        [OperationContract]
        void JobNow(JobExecutionCondition condition);

        /// <summary>
        /// Cancels the specified job regardless to the execution state of the job.
        /// </summary>
        /// <param name="condition">The condition which polling description must fulfills to be canceled. <see cref="JobExecutionCondition.None"/> is handled as "cancel all"</param>
        [OperationContract]
        void CancelJob(JobExecutionCondition condition);
    }
}
