/*
 * Polls one or more UCS managers as a job-engine job and stores what it finds. Execute puts the
 * job description service in mJobDescriptionService, which ExecuteInternal then reads to
 * deserialize the settings. Each request goes to GetUcsObjects, which opens its own connection and
 * collects inventory and events into a UcsResult. Failures are recorded in that result instead of
 * being thrown. The collected UcsJobResults are logged and then XML-serialized to the result
 * stream.
 */
#region

using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using ValteMex.Collector.Contract;
using ValteMex.JobEngine;
using ValteMex.JobEngine.Streaming;
using ValteMex.Logging;
using ValteMex.NPM.UCS;
using ValteMex.Orion.Core.Common;

#endregion

namespace ValteMex.NPM.Jobs
{
  public class UcsJob : IJob2 {
    #region Overriden IJob Base class
    #region Static Methods
    /// <summary>
    /// The settings are stored as XML and read back by ExecuteInternal; TypeName lets the engine
    /// create this class.
    /// </summary>
    public static JobDescription CreateJobDescription(
      UcsJobDescription settings)
    {
      return new JobDescription {
                                  TypeName = typeof (UcsJob).AssemblyQualifiedName,
                                  JobDetailConfiguration =
                                    Serializer.ToXmlString(settings)
                                      };
    }
    #endregion

    #region IJob Members

    public void Cancel() {}

    public void Execute(IJobExecutionHost host) {
      using (var block = log.Block()) {
        if (host == null) {
          throw new ArgumentNullException("host");
        }
        mJobDescriptionService = host.GetHostService<IJobDescriptionService>();
        if (mJobDescriptionService == null) {
          throw new InvalidOperationException("Unable to retrieve Job Description Service");
        }

        UcsJobResults results = ExecuteInternal();
        log.DebugFormat("Returning {0} results.", results.Results.Count);
        // The debug dump is guarded so a serialization failure there is only logged, and the job
        // goes on to write the results.
        try {
          log.DebugFormat("Results: {0}", Serializer.ToXmlString(results));
        } catch (Exception e) {
          log.Error("Serialization error: ", e);
        }

        IJobResultStorage storage = host.GetHostService<IJobResultStorage>();
        // Same stream name as DiscoveryJob, but here the content is XmlSerializer output of
        // UcsJobResults.
        using (Stream output = storage.CreateStream("NPM.Job.resultInfo")) {
          XmlSerializer serializer = new XmlSerializer(typeof (UcsJobResults));
          serializer.Serialize(output, results);
        }
      }
    }

    public void Execute(IJobResultStorage output) {
      throw new NotSupportedException();
    }

    #endregion

    #region Private 

    #region Methods

    private UcsJobResults ExecuteInternal() {
      using (var block = log.Block()) {
        var desc = Serializer.FromXmlString<UcsJobDescription>(
          mJobDescriptionService.JobDescription.JobDetailConfiguration);

        UcsJobResults results = new UcsJobResults();
        results.Results = new List<UcsResult>();

        // One result per request, in request order; an empty request list still yields an empty
        // Results list that is written out.
        foreach (UcsRequest request in desc.Requests) {
          UcsResult result = new UcsResult();

          GetUcsObjects(desc, request, result);

          results.Results.Add(result);
        }
        return results;
      }
    }

    private void GetUcsObjects(UcsJobDescription jobDescription,
                               UcsRequest request,
                               UcsResult result) {
      // A connection per request, disposed when the request finishes, whether it succeeded or
      // failed.
      using (UcsConnection conn = new UcsConnection(UcsSystem.CreateFullIP(
        request.IP, request.Port),
                                                    request.Login,
                                                    request.Password,
                                                    request.UseSSL)) {
        // Any exception marks just this result Failed, so one unreachable manager does not stop
        // the remaining requests; fields filled before the failure stay set.
        try {
          UcsSystem system = new UcsSystem(conn);
          // Stamped with local time before any query, so it marks when polling began.
          result.ResponseTime = DateTime.Now;
          result.Blades = new List<ManagedObject>(system.GetBlades());
          result.Chassis = new List<ManagedObject>(system.GetChassis());
          result.Fans = new List<ManagedObject>(system.GetAllFans());
          result.Psus = new List<ManagedObject>(system.GetAllPsus());
          result.Switches = new List<ManagedObject>(system.GetSwitches());
          result.Manager = system.GetManager();
          // A missing or unparsable currentTime attribute throws here and is caught below as a
          // Failed result.
          DateTime date =
            DateTime.Parse(result.Manager.Attributes["currentTime"]);

          // for some reason, if you pass date without trimming away the time
          // component you'll get only events from the last few seconds.
          date = date.Date;

          // With the time trimmed, events start at midnight of the manager's current day, so a
          // manager time late in the evening still fetches that whole day's events.
          result.Events = new List<ManagedObject>(system.GetEventsFromTime(
            date));

          result.MgmtIfs = new List<ManagedObject>(system.GetMgmtIf());
          result.ChassisToSwitch = new List<ManagedObject>(system.
            GetFabricChassisEp());

          result.ResultType = UcsResultType.Success;
        } catch (UCSInvalidMessageException e) {
          log.Error(e.Message, e);
          // The response carried by this exception is appended so the stored message shows what
          // the manager returned.
          result.ErrorMessage = e.Message + Environment.NewLine + e.Response;
          result.ResultType = UcsResultType.Failed;
        } catch (Exception e) {
          log.Error(e.Message, e);
          result.ErrorMessage = e.Message;
          result.ResultType = UcsResultType.Failed;
        }
      }
    }
    #endregion

    #region Variables
    private static readonly Log log = new Log();
    #endregion

    #region IJobEngine
    private IJobDescriptionService mJobDescriptionService;
    #endregion
    #endregion
    #endregion
    
  }
}
