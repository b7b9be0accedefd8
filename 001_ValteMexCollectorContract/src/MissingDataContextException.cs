using System;

namespace ValteMex.Collector.Contract
{
    public class MissingDataContextException : CollectorException
    {
        /// <summary>
        ///  Creates an instance of <see cref="MissingDataContextException"/>
        /// </summary>
        public MissingDataContextException() : base("Missing DataContext")
        {
        }

		/// <summary>
		/// Constructor with pollingPlanID
		/// </summary>
		/// <param name="pollingPlanID">The polling plan ID</param>
	    public MissingDataContextException(string pollingPlanID) : base(String.Format("Missing DataContext {0}", pollingPlanID))
	    {
		    // The message and the property hold the same ID.
		    PollingPlanID = pollingPlanID;
	    }

		/// <summary>
		/// Gets the polling plan ID
		/// </summary>
	    public string PollingPlanID { get; private set; }
    }
}
