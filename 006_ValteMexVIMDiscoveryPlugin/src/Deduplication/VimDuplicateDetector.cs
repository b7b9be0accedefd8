/*
 * Decides whether two endpoints are the same machine by comparing IP addresses. Each side's set is
 * its own IPAddress plus, when it has a VMwareVSphereDevice feature, that device's
 * IpAddressesValid. The first shared address decides the result: the target being a console
 * address, or neither being one, gives a duplicate, while only the source being one gives
 * not-duplicate. A null endpoint or no shared address gives Unknown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.Deduplication;
using ValteMex.Orion.Discovery.Contract.Interfaces;
using ValteMex.Orion.Discovery.Contract.Protocols;

using ValteMex.VIM.DiscoveryPlugin.Model;

namespace ValteMex.VIM.DiscoveryPlugin.Deduplication
{
    class VimDuplicateDetector : IDuplicateDetector
    {
        public DuplicateTestResult IsDuplicate(DiscoveredEndpoint target, DiscoveredEndpoint source)
        {
            if (target == null || source == null)
            {
                return DuplicateTestResult.Unknown;
            }


			List<IPAddress> sourceAllAddresses = GetAllKnownAddresses(source);
            List<IPAddress> targetAllAddresses = GetAllKnownAddresses(target);

            // The nested loops stop at the first common address, so later matches are never
            // examined.
            foreach (var sourceIp in sourceAllAddresses)
            {
                foreach (var targetIp in targetAllAddresses)
                {
                    if (sourceIp.Equals(targetIp))
                    {
                        // The target check comes first: if both endpoints sit on console
                        // addresses, the pair is still reported as a duplicate.
                        if (IsConsole(target))
                        {
                            string message = "Source endpoint " + source.ToText() + " duplicates target endpoint " + target.ToText() + ".";
                            message += "They have common IP address " + sourceIp.ToString() + ". ";
                            message += "Target endpoint is ESX console.";
                            return DuplicateTestResult.FoundDuplicate(message);
                        }
                        else if (IsConsole(source))
                        {
                            return DuplicateTestResult.NotDuplicate;
                        }
                        else
                        {
                            string message = "Source endpoint " + source.ToText() + " duplicates target endpoint " + target.ToText() + ".";
                            message += "They have common IP address " + sourceIp.ToString() + ". ";
                            return DuplicateTestResult.FoundDuplicate(message);
                        }
                    }
                }
            }

            return DuplicateTestResult.Unknown;
        }

        /// <summary>
        /// True only when the endpoint's own IPAddress is one of its device's
        /// IpAddressesForConsole. Endpoints built by GenerateEsxHosts from a console address meet
        /// this.
        /// </summary>
        private static bool IsConsole(DiscoveredEndpoint host)
        {
            VMwareVSphereDevice vMwareVSphereDevice = host.GetFirstFeatureOfType<VMwareVSphereDevice>();

            if (vMwareVSphereDevice == null)
            {
                return false;
            }

            return vMwareVSphereDevice.IpAddressesForConsole.Any(item => item.Equals(host.IPAddress));
        }

        /// <summary>
        /// Returns the endpoint address together with all valid addresses known for it.
        /// </summary>
        static private List<IPAddress> GetAllKnownAddresses(DiscoveredEndpoint endpoint)
        {
            var addresses = new List<IPAddress>();

            addresses.Add(endpoint.IPAddress);

            var vsphere = endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();

            if (vsphere != null)
            {
                addresses.AddRange(vsphere.IpAddressesValid);
            }

            // Nulls are removed, so an endpoint without IPAddress is still compared by its device
            // addresses alone.
            return addresses.Where(item => item != null).ToList<IPAddress>();

        }

        public int Priority { get { return 1; } }
    }
}
