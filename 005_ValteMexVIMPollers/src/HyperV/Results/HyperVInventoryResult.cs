/*
 * Holds a Hyper-V inventory poll's result: the base inventory data plus a serializable list of IP
 * address strings, which starts empty rather than null.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Linq;
using ValteMex.Orion.Pollers.Framework;

namespace ValteMex.VIM.Pollers.HyperV.Results
{
    [Serializable]
    [DataContract(Name = "HyperVInventoryResult", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
    public class HyperVInventoryResult : InventoryPollerResult
    {
        public HyperVInventoryResult()
        {
            IpAdresses = Enumerable.Empty<string>();
        }

        [DataMember]
        public IEnumerable<string> IpAdresses { get; set; }
    }
}
