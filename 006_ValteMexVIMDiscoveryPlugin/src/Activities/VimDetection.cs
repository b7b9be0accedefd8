/*
 * Probes an endpoint for a VMware vSphere web service and records what it finds. Execute reads the
 * job description and passes DoProbe to InternalExecute as the probe delegate, so another probe
 * can be supplied. When VIM discovery is disabled, InternalExecute returns early with a Success
 * result. Otherwise it takes the endpoint's VMwareVSphereService protocol and VMwareVSphereDevice
 * feature, creating either if absent, bundles them in DoProbeParams and runs the probe, which
 * fills both objects in place. Newly created objects are attached to the endpoint only when the
 * probe connected; objects that already existed stay attached and are overwritten whatever the
 * result.
 */
namespace ValteMex.VIM.DiscoveryPlugin.Activities
{
    using ValteMex.Logging;
    using ValteMex.Orion.Discovery.Contract;
    using ValteMex.Orion.Discovery.Contract.Enums;
    using ValteMex.VIM.Common.Models;
    using ValteMex.VIM.DiscoveryPlugin.Model;
    using ValteMex.VIM.VMware.Jobs;
    using ValteMex.VIM.VMware.Jobs.VMwareService;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// VimDiscoveryPlugin discovery activity.
    /// This activity try't to connect via HTTP(s) and SOAP to
    /// the selected endpoint.
    /// </summary>
    public class VimDetection : Activity
    {
        private static Log log = new Log();

        protected override void Execute(ActivityContext activityContext, DiscoveredEndpoint endpoint)
        {
            if (activityContext == null)
            {
                throw new ArgumentNullException("Invalid context.");
            }

            var cfg = activityContext.ConfigurationManager.GetJobDescription<VimDiscoveryPluginJobDescription>();
            InternalExecute(cfg, endpoint, DoProbe);
        }

        internal void InternalExecute(
            VimDiscoveryPluginJobDescription cfg, DiscoveredEndpoint endpoint, Action<DoProbeParams> probe)
        {
            if (endpoint == null)
                throw new ArgumentNullException("Invalid endpoint.");
            if (cfg == null)
            {
                throw new ArgumentNullException("Configuration for activity not found.");
            }
            log.Debug("VIM detection phase start.");

            // A disabled discovery still reports Success, not a failure outcome, and nothing is
            // probed or added to the endpoint.
            if (!cfg.IsDiscoveryForVimEnabled)
            {
                endpoint.AddActivityResult(
                    new ActivityResultBase
                    {
                        ActivityType = GetType(),
                        Message = "VIM discovery disabled.",
                        Outcome = DiscoveryOutcome.Success
                    });
                log.Info("VIM discovery disabled.");
                return;
            }

            // An existing protocol object is passed to the probe and updated in place, so its
            // earlier values are replaced rather than kept.
            var vmService = endpoint.GetFirstProtocolOfType<VMwareVSphereService>();
            var isVmServiceMissingInEndpoint = false;
            // The isVmServiceMissingInEndpoint and isVimDeviceMissingInEndpoint flags are true
            // when the item was absent and had to be created.
            if (vmService == null)
            {
                vmService = new VMwareVSphereService();
                isVmServiceMissingInEndpoint = true;
            }

            var vimDevice = endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();
            var isVimDeviceMissingInEndpoint = false;
            if (vimDevice == null)
            {
                vimDevice = new VMwareVSphereDevice();
                isVimDeviceMissingInEndpoint = true;
            }

            // The probe receives these objects by reference; InternalExecute afterwards reads
            // vmService.SuccessfullyConnected from the same instance the probe updated.
            var doProbeParams = new DoProbeParams { Cfg = cfg, Endpoint = endpoint,
                FeatureInfo = vimDevice, InfoObject = vmService };
            probe(doProbeParams);

            // A newly created service whose probe did not connect is not added to the endpoint and
            // is dropped with this method's locals.
            if (isVmServiceMissingInEndpoint && vmService.SuccessfullyConnected)
            {
                log.Debug("Protocol of type VMwareVSphereService not found - it was added.");
                endpoint.Protocols.Add(vmService);
            }

            // The device is attached based on the service's connection flag, not on anything in
            // the device itself, so device and service are added together or not at all.
            if (isVimDeviceMissingInEndpoint && vmService.SuccessfullyConnected)
            {
                log.Debug("Feature of type VMwareVSphereDevice not found - it was added.");
                endpoint.Features.Add(vimDevice);
            }

            log.Debug("VIM detection phase end.");
        }

        /// <summary>
        /// Builds a VMwareProbeInfo from the job description's URI templates and credentials, runs
        /// VMwareProbe.ProbeConnect, then copies the connection, login, URI and product results
        /// into the service and device objects and adds one activity result to the endpoint.
        /// </summary>
        private static void DoProbe(DoProbeParams doProbeParams)
        {
            log.Debug("VIM detection phase - probe start.");
            var vimCredentialDatabase = doProbeParams.Cfg.SelectedVmWareCredentials;
            var uriTemplatesDatabase = doProbeParams.Cfg.WebServiceURIs;
            var vimProbe = new VMwareProbe();
            // Each VimCredentials is mapped to a VMwareCredential with Id as CredentialID and
            // Login as Username; TryLogin is true only when at least one credential was selected.
            // For example, with zero credentials the probe is asked to connect without logging in.
            var probeInfo = new VMwareProbeInfo
            {
                UriTemplates = uriTemplatesDatabase.Select(
                    item =>
                    new ServiceURI
                    {
                        Id = item.Id,
                        URI = item.Uri
                    }).ToList(),

                IPAddress = doProbeParams.Endpoint.IPAddress.ToString(),
                Credentials = vimCredentialDatabase.Select(
                    item =>
                    new VMwareCredential
                    {
                        CredentialID = item.Id,
                        Username = item.Login,
                        Password = item.Password,
                        Description = string.Empty
                    }).ToList(),

                TryLogin = vimCredentialDatabase.Any()
            };
            var timeout = doProbeParams.Cfg.ProbeTimeout;

            // Either signal counts as success: the return value of ProbeConnect or a
            // SuccessfullyConnected flag set on probeInfo during the call.
            if (vimProbe.ProbeConnect(probeInfo, timeout) || probeInfo.SuccessfullyConnected)
            {
                log.DebugFormat("VIM detection phase - probe successfull on {0}.", doProbeParams.Endpoint.IPAddress);
                doProbeParams.InfoObject.SuccessfullyConnected = probeInfo.SuccessfullyConnected;
                doProbeParams.InfoObject.SuccessfullyLogged = probeInfo.SuccessfullyLogged;

                if (probeInfo.SuccessfullyLogged)
                {
                    log.DebugFormat("VIM detection phase - logged successfully on {0}.", doProbeParams.Endpoint.IPAddress);
                    doProbeParams.Endpoint.AddActivityResult(
                        new ActivityResultBase
                        {
                            ActivityType = typeof(VimDetection),
                            Message = "VIM detection - logged successfully.",
                            Outcome = DiscoveryOutcome.Success
                        });
                    // The probe reports only the id of the credential that worked, so the matching
                    // entry is looked up to copy its username and password onto the service.
                    var firstCredentials = probeInfo.Credentials.First(
                        item => item.CredentialID == probeInfo.CredentialPassedId);
                    doProbeParams.InfoObject.CredentialId = probeInfo.CredentialPassedId;
                    doProbeParams.InfoObject.Username = firstCredentials.Username;
                    doProbeParams.InfoObject.Password = firstCredentials.Password;
                }
                else
                {
                    log.DebugFormat("VIM detection phase - logging failed on {0}.", doProbeParams.Endpoint.IPAddress);
                    doProbeParams.Endpoint.AddActivityResult(
                        new ActivityResultBase
                        {
                            ActivityType = typeof(VimDetection),
                            Message = "VIM detection - logging failed.",
                            Outcome = DiscoveryOutcome.EvidenceNotFound
                        });
                    // Credential fields are cleared here because the service object may already
                    // exist on the endpoint and still hold values from before.
                    doProbeParams.InfoObject.CredentialId = null;
                    doProbeParams.InfoObject.Username = string.Empty;
                    doProbeParams.InfoObject.Password = string.Empty;
                }

                // The URI used is copied whether or not the login succeeded, because a connection
                // was made in both cases.
                doProbeParams.InfoObject.Uri = probeInfo.UsedServiceURI.URI;
                doProbeParams.InfoObject.UriId = probeInfo.UsedServiceURI.Id;

                if (probeInfo.About != null)
                {
                    doProbeParams.FeatureInfo.ProductVersion = probeInfo.About.ProductVersion;
                    doProbeParams.FeatureInfo.ProductName = probeInfo.About.ProductName;

                    // VirtualCenter maps to false and Esxi to true; any other type leaves IsESX
                    // null, which here means the kind of host is unknown.
                    switch (probeInfo.About.InfrastuctureType)
                    {
                        case InfrastructureType.VirtualCenter:
                            doProbeParams.FeatureInfo.IsESX = false;
                            break;
                        case InfrastructureType.Esxi:
                            doProbeParams.FeatureInfo.IsESX = true;
                            break;
                        default:
                            doProbeParams.FeatureInfo.IsESX = null;
                            break;
                    }
                }
                else
                {
                    // Without About data the product fields are blanked, so values from an earlier
                    // run are not kept.
                    doProbeParams.FeatureInfo.IsESX = null;
                    doProbeParams.FeatureInfo.ProductName = string.Empty;
                    doProbeParams.FeatureInfo.ProductVersion = string.Empty;
                }
            }
            else
            {
                log.DebugFormat("VIM detection phase - probe failed on {0}.", doProbeParams.Endpoint.IPAddress);
                doProbeParams.Endpoint.AddActivityResult(
                    new ActivityResultBase
                    {
                        ActivityType = typeof(VimDetection),
                        Message = "VIM detection - Unable to find VMWare endpoint.",
                        Outcome = DiscoveryOutcome.NotFound
                    });

                // On failure every service field is reset; UriId -1 marks that no service URI was
                // used.
                doProbeParams.InfoObject.SuccessfullyLogged = false;
                doProbeParams.InfoObject.SuccessfullyConnected = false;
                doProbeParams.InfoObject.CredentialId = null;
                doProbeParams.InfoObject.Username = string.Empty;
                doProbeParams.InfoObject.Password = string.Empty;
                doProbeParams.InfoObject.Uri = string.Empty;
                doProbeParams.InfoObject.UriId = -1;

                // IpAddresses gets a new empty list and ParentVcenterIP is blanked, but
                // IpAddressesValid and IpAddressesForConsole are left unchanged.
                doProbeParams.FeatureInfo.IpAddresses = new List<string>();
                doProbeParams.FeatureInfo.IsESX = null;
                doProbeParams.FeatureInfo.ParentVcenterIP = string.Empty;
                doProbeParams.FeatureInfo.ProductName = string.Empty;
                doProbeParams.FeatureInfo.ProductVersion = string.Empty;
            }
            log.Debug("VIM detection phase - probe end.");
        }

        /// <summary>
        /// Carries the job description, the endpoint and the two objects the probe fills, so the
        /// probe delegate needs a single argument.
        /// </summary>
        internal class DoProbeParams
        {
            public VimDiscoveryPluginJobDescription Cfg { get; set; }
            public DiscoveredEndpoint Endpoint { get; set; }
            public VMwareVSphereService InfoObject { get; set; }
            public VMwareVSphereDevice FeatureInfo { get; set; }
        }
    }
}
