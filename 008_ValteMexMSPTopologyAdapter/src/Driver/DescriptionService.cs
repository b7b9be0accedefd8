/*
 * Builds the engine's description of a full topology job from a caller's TopologyJob. The
 * constructor copies every setting that is present into a TopologyPlan, skipping null lists and
 * null entries, so absent settings keep the plan's defaults. The JobDescription property turns the
 * plan's configuration into XML on each read. It names FullTopologyJob as the job type and the
 * IPv4 loopback address as the target node.
 */
using System.Linq;
using System.Net;
using ValteMex.JobEngine;
using ValteMex.Collector.Contract;
using ValteMex.MSP.Topology.Models.Models;
using ValteMex.NTM.BusinessLayer.Jobs;
using ValteMex.Orion.Common;

namespace ValteMex.MSP.Topology.Adapter.Driver
{
    class DescriptionService : IJobDescriptionService
    {
        /// <summary>
        /// Filled once by the constructor; the JobDescription property reads its Config.
        /// </summary>
        private readonly TopologyPlan _plan;

        /// <summary>
        /// Chains to the main constructor with null, which yields a plan with only its defaults.
        /// </summary>
        public DescriptionService() : this(null)
        {
        }
        
        /// <summary>
        /// A null config returns right after the empty plan is created, so no settings are applied.
        /// </summary>
        public DescriptionService(TopologyJob config)
        {
            _plan = new TopologyPlan();

            if (config == null)
            {
                return;
            }

            if (config.HopCount != null)
            {
                _plan.SetHopCount(config.HopCount.Value);
            }

            // An empty exclusion list is treated like a missing one and leaves the plan's default
            // untouched.
            if (config.ExcludeIps != null && config.ExcludeIps.Any())
            {
                _plan.SetDoNotScanIPs(config.ExcludeIps);
            }

            if (config.Subnets != null)
            {
                foreach (var sub in config.Subnets.Where(x => x != null))
                {
                    _plan.Register(sub);
                }
            }

            if (config.Ranges != null)
            {
                foreach (var ran in config.Ranges.Where(x => x != null))
                {
                    _plan.Register(ran);
                }
            }

            if (config.Credentials != null)
            {
                foreach (var credential in config.Credentials.Where(x => x != null))
                {
                    _plan.Register(credential);
                }
            }
            
            if (config.Ips != null)
            {
                foreach (var ip in config.Ips.Where(x => x != null))
                {
                    // IPAddress.Parse throws FormatException on a string that is not a valid
                    // address, which aborts construction.
                    _plan.Register(IPAddress.Parse(ip));
                }
            }

            // Only an explicit true is applied; false and null both leave the plan's default in
            // place.
            if (config.IgnoreIcmpOnly == true)
            {
                _plan.SetIgnoreIcmpOnly(config.IgnoreIcmpOnly.Value);
            }
        }

        public JobDescription JobDescription
        {
            get
            {
                var config = SerializationHelper.ToXmlString(_plan.Config);
                // Results are kept for ten minutes, and the job is aimed at the local machine
                // through 127.0.0.1.
                return new JobDescription
                {
                    TypeName = typeof(FullTopologyJob).AssemblyQualifiedName,
                    JobNamespace = "ValteMex.NTM.BusinessLayer.Jobs",
                    JobDetailConfiguration = config,
                    ResultTTL = System.TimeSpan.FromMinutes(10),
                    TargetNode = new HostAddress("127.0.0.1", AddressType.IPV4)
                };
            }
        }
    }
}
