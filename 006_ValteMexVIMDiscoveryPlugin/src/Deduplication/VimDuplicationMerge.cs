namespace ValteMex.VIM.DiscoveryPlugin.Deduplication
{
    using ValteMex.Logging;
    using ValteMex.Orion.Discovery.Contract;
    using ValteMex.Orion.Discovery.Contract.Interfaces;
    using ValteMex.VIM.DiscoveryPlugin.Model;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;

    /// <summary>
    /// <para>VimDuplicationMerge merges the common information of the discovered NPM endpoints with the discovered
    /// VIM endpoints.</para>
    /// <para>The following information in the <see cref="VMwareVSphereDevice"/> feature contribute
    /// to the merge (depending if the NPM endpoint has already a VIM feature configured):</para>
    /// <para>1) Adding missing addresses from NPM discovery into the VIM feature of the NPM endpoint</para>
    /// </summary>
    internal class VimDuplicationMerge : IDuplicateMerge
    {
        private static readonly Log log = new Log();

        /// <summary>
        /// Return the priority.
        /// </summary>
        public int Priority
        {
            get { return 1; }
        }

        /// <summary>
        /// Merges source into target only when both are present and they share an address, either
        /// the endpoint address itself or one of the feature's valid addresses.
        /// </summary>
        public void Migrate(DiscoveredEndpoint target, DiscoveredEndpoint source)
        {
            if (source == null || target == null)
                return;
            if (!target.IPAddress.Equals(source.IPAddress))
            {
                if (!IsCommonIpAddress(target, source))
                    return;
            }
            else
            {
                log.DebugFormat(
                    "Deduplication merge of {0} into {1} because of identical address.", source.ToText(), target.ToText());
            }
            MergeFeatures(target, source);
            MergeProtocols(target, source);
        }

        private bool IsCommonIpAddress(DiscoveredEndpoint targetEndpoint, DiscoveredEndpoint sourceEndpoint)
        {
            var targetFeature = targetEndpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();
            var sourceFeature = sourceEndpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();
            var targetAddresses = new List<IPAddress>();
            var sourceAddresses = new List<IPAddress>();
            targetAddresses.Add(targetEndpoint.IPAddress);
            sourceAddresses.Add(sourceEndpoint.IPAddress);
            if (targetFeature != null)
                targetAddresses.AddRange(targetFeature.IpAddressesValid);
            if (sourceFeature != null)
                sourceAddresses.AddRange(sourceFeature.IpAddressesValid);

            bool isAnyIpAddressMatch = sourceAddresses.Any(item => targetAddresses.Contains(item));

            // The address strings are built only when debug logging is on; Aggregate cannot fail
            // on an empty sequence here because each list already holds the endpoint address.
            if (isAnyIpAddressMatch && log.IsDebugEnabled)
            {
                const string messTempl = "Deduplication merge of {0} into {1} because of at least one common address.";
                log.DebugFormat(messTempl, sourceEndpoint.ToText(), targetEndpoint.ToText());
                var sourceText = sourceAddresses.Select(item => item.ToString()).Aggregate((a, b) => a + ", " + b);
                var targetText = targetAddresses.Select(item => item.ToString()).Aggregate((a, b) => a + ", " + b);
                log.DebugFormat("Source addresses: {0}", sourceText);
                log.DebugFormat("Target addresses: {0}", targetText);
            }
            return isAnyIpAddressMatch;
        }

        internal void MergeProtocols(DiscoveredEndpoint targetEndpoint, DiscoveredEndpoint sourceEndpoint)
        {
            // no protocols at the moment
        }

        /// <summary>
        /// When existing address has less addresses, only the new addresses have to be merged (see TestMergeFeatures06)
        /// </summary>
        internal void MergeFeatures(DiscoveredEndpoint targetEndpoint, DiscoveredEndpoint sourceEndpoint)
        {
            var targetFeature = targetEndpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();
            var sourceFeature = sourceEndpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();

            // With no VIM feature on the source there is nothing to merge.
            if (sourceFeature == null) return;

            if (targetFeature == null)
            {
                log.DebugFormat("VIM feature VMwareVSphereDevice from {0} will be copied into {1}.", sourceEndpoint.ToText(), targetEndpoint.ToText());
                // The source feature object itself is attached to the target, not a copy, so both
                // endpoints refer to the same instance afterwards.
                targetEndpoint.Features.Add(sourceFeature);
                return;
            }

            // An existing parent vCenter address on the target takes precedence; it is filled from
            // the source only when empty.
            if (string.IsNullOrEmpty(targetFeature.ParentVcenterIP))
            {
                log.DebugFormat("VMwareVSphereDevice.ParentVcenterIP from {0} will be copied into {1}.", sourceEndpoint.ToText(), targetEndpoint.ToText());
                targetFeature.ParentVcenterIP = sourceFeature.ParentVcenterIP;
            }

            log.DebugFormat("VMwareVSphereDevice addresses from {0} will be copied into {1}.", sourceEndpoint.ToText(), targetEndpoint.ToText());
            // Source entries come first, and Distinct keeps the first occurrence of each. For
            // example, source [a, b] and target [b, c] give [a, b, c].
            var ipNames = sourceFeature.IpAddresses.Concat(targetFeature.IpAddresses).Distinct().ToList();
            var ipOrions = sourceFeature.IpAddressesForConsole.Concat(targetFeature.IpAddressesForConsole).Distinct().ToList();
            var ipValids = sourceFeature.IpAddressesValid.Concat(targetFeature.IpAddressesValid).Distinct().ToList();
            // The unions read the target lists, so they are taken into lists before those lists
            // are cleared; otherwise the target entries would be lost.
            targetFeature.IpAddresses.Clear();
            targetFeature.IpAddressesForConsole.Clear();
            targetFeature.IpAddressesValid.Clear();
            targetFeature.IpAddresses.AddRange(ipNames);
            targetFeature.IpAddressesForConsole.AddRange(ipOrions);
            targetFeature.IpAddressesValid.AddRange(ipValids);
        }
    }
}
