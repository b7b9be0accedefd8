/*
 * Inventory step for endpoints that have a VMwareVSphereDevice feature and a VMwareVSphereService
 * protocol whose login succeeded. Execute reads host systems and virtual machines from the service
 * Uri with the stored username and password, then branches on IsESX. For an ESX endpoint it stores
 * the first host's addresses on the device and may queue guest endpoints. For a vCenter it queues
 * one endpoint per ESX host plus guest endpoints. GenerateEsxHosts and GenerateVirtualMachines
 * turn entity lists into endpoints through ParseAddress and CreateEndpointFromIpAddress.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

using ValteMex.Common.Collections;
using ValteMex.Logging;

using ValteMex.VIM.DiscoveryPlugin.Model;
using ValteMex.VIM.VMware.Jobs;
using ValteMex.VIM.VMware.Jobs.VMwareService;
using ValteMex.VIM.VMware.Util.VMwareEntities;

using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.Enums;
using ValteMex.Orion.Discovery.Contract.Inventory;
using ValteMex.Orion.Core.Common;


namespace ValteMex.VIM.DiscoveryPlugin.Activities
{
    /// <summary>
    /// Inventory for VMware vSphere. 
    /// </summary>
    public class VimInventory : InventoryStep
    {
        private static Log log = new Log();
        
        /// <summary>
        /// Check if Inventory should run on endpoint
        /// </summary>
        public override bool ShouldExecute(DiscoveredEndpoint endpoint)
        {
            // Both lookups happen before the alive check but are only used by the final test.
            VMwareVSphereService vMwareVSphereService = endpoint.GetFirstProtocolOfType<VMwareVSphereService>();
            VMwareVSphereDevice vMwareVSphereDevice = endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();

			log.DebugFormat("VIM inventory phase - should execute on {0}.", endpoint.ToText());

			if (endpoint.IsAlive == false)
            {
                log.DebugFormat("VIM inventory - endpoint {0} skipped because IsAlive = false.", endpoint.ToText());

                endpoint.AddActivityResult(new ActivityResultBase()
                {
                    ActivityType = this.GetType(),
                    Message = "VIM inventory - endpoint not alive.",
                    Outcome = DiscoveryOutcome.Failure,
                });

                return false;
            }

            // A live endpoint runs only when the protocol exists, its login succeeded and the
            // device feature exists. Execute then relies on both without null checks.
            return (vMwareVSphereService != null && vMwareVSphereService.SuccessfullyLogged && vMwareVSphereDevice != null);
        }

        protected override DiscoveredElement GetTargetElement(DiscoveredEndpoint endpoint)
        {
            return endpoint;
        }
		
		/// <summary>
        /// Get information about target.
        /// <para />
        /// 1. For ESX, read host addresses and virtual machines from the ESX server. <para />
        /// 2. For vCenter, read ESX hosts and virtual machines from the vCenter server.
        /// </summary>
        /// <param name="activityContext"></param>
        /// <param name="endpoint"></param>
        protected override void Execute(ActivityContext activityContext, DiscoveredEndpoint endpoint)
        {
            log.DebugFormat("VIM inventory phase start on {0}.", endpoint.IPAddress);

            VMwareVSphereService vMwareVSphereService = endpoint.GetFirstProtocolOfType<VMwareVSphereService>();
            VMwareVSphereDevice vMwareVSphereDevice = endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();

            // The job description supplies the ProbeTimeout passed to every entity read.
            VimDiscoveryPluginJobDescription description = activityContext.ConfigurationManager.GetJobDescription<VimDiscoveryPluginJobDescription>();

            // if it is ESX
            if (vMwareVSphereDevice.IsESX == true)
            {
                log.Debug("VIM inventory - ESX server.");

                endpoint.AddActivityResult(new ActivityResultBase()
                {
                    ActivityType = GetType(),
                    Message = "VIM inventory - ESX server found.",
                    Outcome = DiscoveryOutcome.Success,
                });

                // ESX endpoints built by GenerateEsxHosts from a vCenter carry
                // SubItemsAlreadyGenerated = true, so they skip this second read of the same host.
                if (!vMwareVSphereDevice.SubItemsAlreadyGenerated)
                {
                    // Uri is a format pattern; string.Format puts the endpoint address, as
                    // returned by ToStringIpForUri, into its {0} placeholder.
                    string uri = string.Format(vMwareVSphereService.Uri, endpoint.IPAddress.ToStringIpForUri());
                    SWTuple<List<VMwHostSystem>, List<VMwVirtualMachine>> esxBundle = VMwareEntityReader.ReadEsxHostsAndVirtualMachines(uri, description.ProbeTimeout, 
						vMwareVSphereService.Username, vMwareVSphereService.Password);
                    if (esxBundle != null)
                    {
                        List<VMwHostSystem> esxHosts = esxBundle.Item1;
                        if (esxHosts != null && esxHosts.Count > 0)
                        {
                            log.DebugFormat("VIM inventory phase - found IP addresses for ESX on {0}.", endpoint.IPAddress);
                            // Only the first host system's addresses are stored on the device,
                            // replacing any earlier IpAddresses.
                            List<string> addresses = VMwareEntityReader.GetAddressesForEsxHost(esxHosts[0]);
                            vMwareVSphereDevice.IpAddresses = addresses;
                        }
                        
                        // Host addresses above are recorded even when scope extension is disabled;
                        // only queuing of guests is gated here.
                        if (!activityContext.DiscoveryFlags.DisableScopeExtension)
                        {
                            List<VMwVirtualMachine> machines = esxBundle.Item2;
                            if (machines != null && machines.Count > 0)
                            {
                                // GenerateVirtualMachines returns a deferred query. Count() and
                                // the foreach below each run it, so endpoint objects are built
                                // twice; the counted number still equals the number queued.
                                IEnumerable<DiscoveredEndpoint> newEndpoints = GenerateVirtualMachines(machines, endpoint.HopLeftCount);

                                endpoint.AddActivityResult(new ActivityResultBase()
                                {
                                    ActivityType = GetType(),
                                    Message = string.Format("VIM inventory - {0} new endpoints added.", newEndpoints.Count()),
                                    Outcome = DiscoveryOutcome.Success,
                                });

                                foreach (DiscoveredEndpoint newEndpoint in newEndpoints)
                                {
                                    activityContext.NewEndPoints.AddNewEndpoint(newEndpoint);
                                }
                            }
                        }
                    }
                }
            }

            // if it is vCenter
            else if (vMwareVSphereDevice.IsESX == false)
            {
                endpoint.AddActivityResult(new ActivityResultBase()
                {
                    ActivityType = GetType(),
                    Message = "VIM inventory - vCenter server found.",
                    Outcome = DiscoveryOutcome.Success,
                });

                // In the vCenter branch, a disabled scope extension skips the remote read
                // entirely, so only the "found" result is recorded.
                if (!activityContext.DiscoveryFlags.DisableScopeExtension)
                {
                    int hopCount = endpoint.HopLeftCount;
					string uri = string.Format(vMwareVSphereService.Uri, endpoint.IPAddress.ToStringIpForUri());

					
                    var esxBundle = VMwareEntityReader.ReadEsxHostsAndVirtualMachines(
                        uri, 
                        description.ProbeTimeout, 
						vMwareVSphereService.Username, 
						vMwareVSphereService.Password);
                    
                    if (esxBundle != null)
                    {
                        List<DiscoveredEndpoint> newEndpoints = new List<DiscoveredEndpoint>();

                        List<VMwHostSystem> esxHosts = esxBundle.Item1;
                        if (esxHosts != null && esxHosts.Count > 0)
                        {
                            // Every generated ESX device keeps this vCenter's address as its
                            // ParentVcenterIP.
                            string parentVCenterIP = endpoint.IPAddress.ToString();
                            newEndpoints.AddRange(GenerateEsxHosts(esxHosts, hopCount, parentVCenterIP));
                        }

                        List<VMwVirtualMachine> machines = esxBundle.Item2;
                        if (machines != null && machines.Count > 0)
                        {
                            newEndpoints.AddRange(GenerateVirtualMachines(machines, endpoint.HopLeftCount));
                        }

                        // newEndpoints is a materialized list here, so Count() does not rebuild
                        // anything.
                        endpoint.AddActivityResult(new ActivityResultBase()
                        {
                            ActivityType = GetType(),
                            Message = string.Format("VIM inventory - {0} new endpoints added.", newEndpoints.Count()),
                            Outcome = DiscoveryOutcome.Success,
                        });

                        foreach (DiscoveredEndpoint newEndpoint in newEndpoints)
                        {
                            activityContext.NewEndPoints.AddNewEndpoint(newEndpoint);
                        }
                    }
                }
            }

            log.DebugFormat("VIM inventory phase end on {0}.", endpoint.IPAddress);
        }
        private static List<IPAddress> ValidateAddresses(IEnumerable<string> addresses)
        {
            return addresses.Select(ParseAddress).Where(item => item != null).ToList<IPAddress>();
        }

        /// <summary>
        /// For each host it gathers console, external vnic and all addresses, and builds at most
        /// one endpoint per host. A host with no valid console or vnic address yields none.
        /// </summary>
        private static IEnumerable<DiscoveredEndpoint> GenerateEsxHosts(IEnumerable<VMwHostSystem> hosts, int hopCount, string parentVCenterIP)
        {
            List<DiscoveredEndpoint> newEndpoints = new List<DiscoveredEndpoint>();
            foreach (VMwHostSystem hostSystem in hosts)
            {
                List<string> consoleHostAddresses = VMwareEntityReader.GetConsoleAddressesForEsxHost(hostSystem);
                List<string> externalVnicAdresses = VMwareEntityReader.GetVnicAddressesForEsxHost(hostSystem);
                List<string> allAddresses = VMwareEntityReader.GetAddressesForEsxHost(hostSystem);

				List<IPAddress> validAddresses = ValidateAddresses(allAddresses);
                
				List<IPAddress> validConsoleAddresses = ValidateAddresses(consoleHostAddresses);
                List<IPAddress> validExternalVnicAdresses = ValidateAddresses(externalVnicAdresses);

				// Console addresses come first in the concatenation, so a vnic address is used
				// only when the host has no valid console address.
				IEnumerable<IPAddress> consoleAndVnicAdresses = validConsoleAddresses.Concat(validExternalVnicAdresses).Take(1);
				
				// Create new endpoint only for the first address from consoles and external vnics.
				
                foreach (IPAddress ipAddress in consoleAndVnicAdresses)
                {
					DiscoveredEndpoint endpoint = CreateEndpointFromIpAddress(ipAddress, hopCount);
					
					// IpAddresses keeps the raw strings, while IpAddressesValid and
					// IpAddressesForConsole hold parsed addresses that VimDuplicateDetector
					// compares.
					VMwareVSphereDevice vSphereDevice = new VMwareVSphereDevice()
					{
						IpAddresses = allAddresses,
						IpAddressesValid = validAddresses,
						IpAddressesForConsole = validConsoleAddresses,
						IsESX = true,
						ParentVcenterIP = parentVCenterIP,
						ProductName = hostSystem.ProductName,
						ProductVersion = hostSystem.ProductVersion,
						SubItemsAlreadyGenerated = true // preventing of rediscovering ESX host features with VIM service
					};
					
					// The endpoint carries this device as a feature, which is how later steps and
					// the duplicate detector find its address lists.
					endpoint.Features.Add(vSphereDevice);
					
					newEndpoints.Add(endpoint);
                }
            }

            return newEndpoints;
        }

        /// <summary>
        /// Flattens the guest addresses of all machines, drops unparsable ones and maps each to an
        /// endpoint. A guest with two valid addresses yields two endpoints, and an address repeated
        /// on two guests is not merged here.
        /// </summary>
        private static IEnumerable<DiscoveredEndpoint> GenerateVirtualMachines(IEnumerable<VMwVirtualMachine> machines, int hopCount)
        {
            var addresses = machines.SelectMany(VMwareEntityReader.GetAddressesForGuest).Select(ParseAddress).Where(item => item != null);

            return addresses.Select(item => CreateEndpointFromIpAddress(item, hopCount));
        }

        /// <summary>
        /// Returns null rather than throwing for null, empty or unparsable input, so callers can
        /// filter with a null check.
        /// </summary>
        private static IPAddress ParseAddress(string address)
        {
            if (String.IsNullOrEmpty(address))
            {
                return null;
            }

            IPAddress ipAddress;

            // TryParse accepts both IPv4 and IPv6 text.
            if (IPAddress.TryParse(address, out ipAddress))
            {
                return ipAddress;
            }

            return null;
        }

        /// <summary>
        /// The endpoint is named by address.ToString(), so address must be non-null.
        /// ForceNextIteration is set on every endpoint created here, including those from
        /// HyperVInventory.
        /// </summary>
        internal static DiscoveredEndpoint CreateEndpointFromIpAddress(IPAddress address, int hopLeftCount)
        {
            DiscoveredEndpoint endpoint = new DiscoveredEndpoint(address.ToString())
                                          {
                                              IPAddress = address,
                                              HopLeftCount = hopLeftCount,
                                              ForceNextIteration = true
                                          };

            return endpoint;
        }
    }
}
