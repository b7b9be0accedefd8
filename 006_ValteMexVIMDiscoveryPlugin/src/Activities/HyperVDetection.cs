/*
 * Decides whether a discovered endpoint gets a Hyper-V feature. Execute reads the Hyper-V job
 * description from the context and passes it, the endpoint and a new HyperVPollerGeneric to
 * InternalExecute. InternalExecute takes the poller as a HyperVPollerBase parameter, so another
 * poller can be supplied. An SNMP protocol on the endpoint takes precedence: the activity records
 * an Info result and stops without querying WMI. Otherwise the WMI context goes to the poller. A
 * positive answer adds a DiscoveredHyperVFeature if none exists and records Success; a negative
 * answer or a missing WMI context records NotSupported.
 */
namespace ValteMex.VIM.DiscoveryPlugin.Activities
{
    using ValteMex.Logging;
    using ValteMex.Orion.Discovery.Contract;
    using ValteMex.Orion.Discovery.Contract.Enums;
    using ValteMex.Orion.Discovery.Contract.Protocols;
    using ValteMex.Orion.Pollers.Framework;
    using ValteMex.VIM.DiscoveryPlugin.Model;
    using ValteMex.VIM.Pollers.HyperV.WMI;
    using System;

    /// <summary>
    /// Hyper-V discovery activity.
    /// Detects the Hyper-V server feature on WMI capable nodes.
    /// </summary>
    public class HyperVDetection : Activity
    {
        private static Log log = new Log();

        /// <summary>
        /// Entry point called with the activity context; it builds the real poller, and all of the
        /// detection logic runs in InternalExecute.
        /// </summary>
        protected override void Execute(ActivityContext activityContext, DiscoveredEndpoint endpoint)
        {
            if (activityContext == null)
            {
                throw new ArgumentNullException("activityContext");
            }

            var cfg = activityContext.ConfigurationManager.GetJobDescription<HyperVDiscoveryPluginJobDescription>();
            var hyperVPoller = new HyperVPollerGeneric();
            InternalExecute(cfg, endpoint, hyperVPoller);
        }

        internal void InternalExecute(HyperVDiscoveryPluginJobDescription cfg, DiscoveredEndpoint endpoint,
            HyperVPollerBase hyperVPoller)
        {
            if (endpoint == null)
            {
                throw new ArgumentNullException("endpoint");
            }

            if (cfg == null)
            {
                throw new ArgumentNullException("cfg");
            }

            if (hyperVPoller == null)
            {
                throw new ArgumentNullException("hyperVPoller");
            }

            log.Debug("Hyper-V detection phase start.");

            // SNMP is checked before WMI, so a node offering both protocols never reaches the
            // poller and is reported only with an Info outcome.
            DiscoveredSnmpContext snmpContext = endpoint.GetFirstProtocolOfType<DiscoveredSnmpContext>();
            if (snmpContext != null)
            {
                endpoint.AddActivityResult(GetBasicResult(DiscoveryOutcome.Info, "Node supports SNMP - WMI capability is ignored and Hyper-V cannot be polled."));
                log.Debug("Node is SNMP capable and will be imported like SNMP.");
                return;
            }

            DiscoveredWmiContext wmiContext = endpoint.GetFirstProtocolOfType<DiscoveredWmiContext>();
            if (wmiContext != null)
            {
                // The poller receives the WMI context's global settings, settings and credentials,
                // and its boolean answer selects the outcome below.
                bool hyperVSupported = hyperVPoller.IsHyperVSupported(wmiContext.GlobalSettings, wmiContext.Settings, wmiContext.Credentials);
                if (hyperVSupported)
                {
                    // Any existing feature is reused, so running detection again on the same
                    // endpoint does not add a second DiscoveredHyperVFeature.
                    DiscoveredHyperVFeature hyperVFeature = endpoint.GetFirstFeatureOfType<DiscoveredHyperVFeature>();
                    if (hyperVFeature == null)
                    {
                        hyperVFeature = new DiscoveredHyperVFeature();
                        endpoint.Features.Add(hyperVFeature);
                    }

                    endpoint.AddActivityResult(GetBasicResult(DiscoveryOutcome.Success));
                }
                else
                {
                    endpoint.AddActivityResult(GetBasicResult(DiscoveryOutcome.NotSupported, "Hyper-V server feature not detected."));
                }
            }
            else
            {
                endpoint.AddActivityResult(GetBasicResult(DiscoveryOutcome.NotSupported, "Node is not WMI capable."));
            }

            // The SNMP branch returns early and skips this end-of-phase log line.
            log.Debug("Hyper-V detection phase end.");
        }
    }
}
