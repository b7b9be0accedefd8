using System.ServiceModel;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Polling controller service promoted as WCF service.
    /// </summary>
    [ServiceContract(
        Name = "RemoteData",
        Namespace = "http://schemas.valtemex.com/2009/07/collector")
    ]
    public interface IRemoteDataService
    {
        /// <summary>
        /// Enqueues the data result corresponding to jobs specified by conditions.
        /// </summary>
        /// <param name="data">The data.</param>
        [OperationContract]
        void SubmitData(PropertyBag[] data);
    }
}
