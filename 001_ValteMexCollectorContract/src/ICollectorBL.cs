/*
 * Declares an alert source with fire and reset events, and a WCF service contract whose single
 * operation takes a job execution condition.
 */
using ValteMex.Collector.Contract;
using System;
using System.ServiceModel;

namespace ValteMex.Collector.Contract
{
	public interface IBasicAlertsManager
	{
		event EventHandler<EventFireAlertActionBase> FireAlert;

		event EventHandler<EventFireAlertActionBase> ResetAlert;
	}

	[ServiceContract(Name = "CollectorBusinessLayerService", Namespace = "http://schemas.collector.example/2014/01/collector")]
	public interface ICollectorBL
	{
		[OperationContract]
		void EnforcePollingPlanRefresh(JobExecutionCondition condition);
	}
}
