/*
 * Provides the shared base for WMI-based Hyper-V pollers. The public entry points store the
 * global, node and credential settings through SetPameters, then hand off to abstract overloads
 * that subclasses implement for inventory and for the support check. Helpers run a WMI query for a
 * single property and build requests with a configured enumeration block size. Each recorded poll
 * duration also goes into the Hyper-V performance counters. Logging overloads write debug-level
 * section timings and pair Start and End calls by section id through a per-instance stopwatch
 * dictionary, so Start must come before the matching End for an elapsed time to appear.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using System.Text;
using ValteMex.Net.WMI;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.Orion.Pollers.Framework.WMI;
using ValteMex.VIM.Common.Helpers;
using ValteMex.VIM.Pollers.HyperV.Results;
using ValteMex.Orion.Core.SharedCredentials;

namespace ValteMex.VIM.Pollers.HyperV.WMI
{
    
    public abstract class HyperVPollerBase : WmiPollerBase, IInventory
    {
        #region Constants

        /// <summary>
        /// Read once from configuration with a default of 200, and applied to every request built
        /// by CreateWmiRequest.
        /// </summary>
        protected static readonly int WmiRequestBlockSize = ConfigSettingHelper.GetInt("WmiRequest.EnumerationOptions.BlockSize", 200);
        #endregion

        /// <summary>
        /// Keyed by section id. Start adds or replaces an entry and End removes it, so an End with
        /// no matching Start logs without an elapsed time.
        /// </summary>
        private Dictionary<string, Stopwatch> stopwatchDictionary = new Dictionary<string, Stopwatch>();

        #region C'tor

        protected HyperVPollerBase(string pollerType)
            : base(pollerType, typeof(HyperVPollerResult).Name)
        {
        }

        protected HyperVPollerBase(string pollerType, string resultType)
            : base(pollerType, resultType)
        {
        }
        #endregion

        #region Polling code

        /// <summary>
        /// Stores the settings and credentials first, so the abstract overload runs against this
        /// node's parameters.
        /// </summary>
        public InventoryResultBase DoInventory(GlobalSettingsBase globalSettings, SettingsBase nodeSettings, InventorySettingsBase inventorySettings, Credential credentials)
        {
            SetPameters(globalSettings, nodeSettings, credentials);
            return DoInventory(inventorySettings);
        }

        protected abstract InventoryResultBase DoInventory(InventorySettingsBase inventorySettings);


        public virtual bool IsHyperVSupported(GlobalSettingsBase globalSettings, SettingsBase nodeSettings, Credential credentials)
        {
            SetPameters(globalSettings, nodeSettings, credentials);
            return IsHyperVSupported();
        }

        protected abstract bool IsHyperVSupported();

        /// <summary>
        /// Keeps the base recording and passes the same tick count to the Hyper-V average-duration
        /// counters.
        /// </summary>
        protected override void RecordDuration(long elapsedTicks)
        {
            base.RecordDuration(elapsedTicks);
            PollerPerformanceCounters.Instance.IncreaseAvgWmiHyperVPollerDuration(elapsedTicks);
        }

        #endregion

        #region Data collection methods

        /// <summary>
        /// Returns the named property from the first row only, because the loop body returns on its
        /// first pass. An empty result yields default(TResult), such as 0 for int or null for
        /// string.
        /// </summary>
        protected virtual TResult GetWmiResult<TResult>(WmiRequest wmiRequest, string propertyName) where TResult : IConvertible
        {

            using (IDataReader dataReader = Manager.Query(wmiRequest))
            {
                while (dataReader.Read())
                {

                    return WmiReaderHelper.ReadValue<TResult>(dataReader, propertyName);
                }
                return default(TResult);
            }
        }

        /// <summary>
        /// Calls the base request builder and sets the configured block size on each request it
        /// returns.
        /// </summary>
        protected WmiRequest CreateWmiRequest(System.Management.ObjectQuery query)
        {
            WmiRequest request = base.CreateWmiRequest(query);
            request.EnumerationOptions.BlockSize = WmiRequestBlockSize;
            return request;
        }

        #endregion Data collection methods

        #region Logging methods

        /// <summary>
        /// enum representing poll details logging phases
        /// </summary>
        protected enum LoggingPhase
        {
            OneTime, // pass the collected data to the method does the logging
            Start, // marks the start of the polling - saves the time to a stopwatch identified by section id
            End // marks the end of the polling - calculates the elapsed time from saved stopwatch identified by section id
        }

        /// <summary>
        /// Starts or stops the log data collection in the specified phase.
        /// Section id is automatically determined.
        /// </summary>
        protected virtual void LogPollDetails(LoggingPhase phase)
        {
            LogPollDetails(phase, null, null);
        }

        /// <summary>
        /// Starts or stops the log data collection or logs the given data in the specified phase.
        /// Section id is automatically determined.
        /// </summary>
        protected virtual void LogPollDetails(LoggingPhase phase, object objectToLog)
        {
            LogPollDetails(phase, null, objectToLog);
        }

        /// <summary>
        /// Starts or stops the log data collection in the specified phase with the given description.
        /// Section id is automatically determined.
        /// </summary>
        protected virtual void LogPollDetails(LoggingPhase phase, string phaseDescription)
        {
            LogPollDetails(phase, phaseDescription, null);
        }


        /// <summary>
        /// Starts or stops the log data collection or logs the given data in the specified phase.
        /// Section id is the name of the calling method.
        /// </summary>
        protected virtual void LogPollDetails(LoggingPhase phase, string phaseDescription, object objectToLog)
        {
            try
            {
                // Returning before building a stack trace skips the frame walk when debug logging
                // is off.
                if (!log.IsDebugEnabled) return;
                // Frame 0 is this method. The first frame with a different name becomes the
                // section id, which skips every LogPollDetails overload on the stack because they
                // share this name. Example: DoInventory calling LogPollDetails(Start) gives frames
                // LogPollDetails, LogPollDetails, DoInventory, so the section is DoInventory.
                var stackTrace = new StackTrace();
                string currentMethodName = stackTrace.GetFrame(0).GetMethod().Name;

                StackFrame callingMethodFrame
                    = stackTrace.GetFrames()
                    .FirstOrDefault(frame => !frame.GetMethod().Name.Equals(currentMethodName, StringComparison.Ordinal));

                string callingMethodName = callingMethodFrame != null ? callingMethodFrame.GetMethod().Name : "Unknown";

                LogPollDetails(callingMethodName, phase, phaseDescription, objectToLog);
            }
            catch (Exception ex)
            {
                // Any failure while resolving the caller is logged at debug level and swallowed,
                // so logging does not end the poll.
                log.DebugFormat("Error during logging poll details: {0}", ex);
            }
        }

        protected virtual void LogPollDetails(string sectionId, LoggingPhase phase, string phaseDescription, object objectToLog)
        {
            try
            {
                if (!log.IsDebugEnabled) return;
                if (String.IsNullOrEmpty(sectionId)) return;

                long? elapsedTimeInMs = null;
                Stopwatch stopwatch = null;
                switch (phase)
                {
                    case LoggingPhase.OneTime:
                        // OneTime reports the time since a pending Start of the same section
                        // without stopping that stopwatch or removing its entry.
                        if (stopwatchDictionary.TryGetValue(sectionId, out stopwatch))
                        {
                            elapsedTimeInMs = stopwatch.ElapsedMilliseconds;
                        }
                        break;
                    case LoggingPhase.Start:
                        // A repeated Start for the same section replaces the earlier stopwatch and
                        // restarts the timing.
                        stopwatch = new Stopwatch();
                        stopwatchDictionary[sectionId] = stopwatch;
                        stopwatch.Start();
                        break;
                    case LoggingPhase.End:
                        // End stops and removes the entry. With no matching Start it still logs,
                        // but without the elapsed line.
                        if (stopwatchDictionary.TryGetValue(sectionId, out stopwatch))
                        {
                            stopwatch.Stop();
                            elapsedTimeInMs = stopwatch.ElapsedMilliseconds;
                            stopwatchDictionary.Remove(sectionId);
                        }
                        break;
                }


                StringBuilder stringBuilder = new StringBuilder();

                // Example: phase End with description "VMs" and 1500 ms elapsed gives "Section
                // [DoInventory], Phase [End (VMs)]" followed by the line "Elapsed time from
                // [Start] phase: 1500 ms".
                phaseDescription = string.IsNullOrEmpty(phaseDescription) ? string.Empty : string.Format(" ({0})", phaseDescription);
                stringBuilder.AppendFormat("Section [{0}], Phase [{1}{2}]", sectionId, phase, phaseDescription);
                if (elapsedTimeInMs.HasValue)
                {
                    stringBuilder.AppendLine();
                    stringBuilder.AppendFormat("Elapsed time from [{0}] phase: {1} ms", LoggingPhase.Start, elapsedTimeInMs);
                }

                // Object properties are dumped only at verbose level, on top of the debug check
                // above.
                if (log.IsVerboseEnabled && objectToLog != null)
                {
                    stringBuilder.AppendLine();
                    string properties = LoggingHelper.DumpObjectProperties(objectToLog);
                    stringBuilder.Append(properties);
                }
                log.Debug(stringBuilder.ToString());
            }
            catch (Exception ex)
            {
                log.DebugFormat("Error during logging poll details: {0}", ex);
            }
        }

        #endregion Logging methods
    }
}
