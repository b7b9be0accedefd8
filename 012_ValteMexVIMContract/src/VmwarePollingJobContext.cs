/*
 * Serializable input passed to extensions for Poll and GetAdditionalProperties, carrying the
 * endpoint details, session cookies, already collected objects and the node being polled.
 */
using System.Collections.Generic;
using System.Net;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Common.VMWareAPI;

namespace ValteMex.VIM.Contract
{
    [System.Serializable] 
    public class VmwarePollingJobContext
    {
        public VmwareServiceVersion ServiceVersion { get; set; }
        /// <summary>
        /// Decides which attributed properties VMwareClassDescription includes for this job.
        /// </summary>
        public VmwareApiVersion ApiVersion { get; set; }
        public string SdkUri { get; set; }
        public CookieCollection LoginCookie { get; set; }
        public InfrastructureType PollingInfrastructureType { get; set; }
        public Dictionary<string, List<VMwareObject>> ClassObjects { get; set; }
        public int NodeID { get; set; }
        public List<string> IgnoredModules { get; set; }
        public PollingTask PollingTask { get; set; }
    }
}
