/*
 * Groups the managed node details tied to one topology job id, together with a timestamp.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models.NCentral
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class ManagedInventory
    {
        [DataMember(Name = "topologyJobId")]
        public int TopologyJobId { get; set; }

        /// <summary>
        /// DateTime is a struct, so it is omitted only when it equals default(DateTime).
        /// </summary>
        [DataMember(Name = "timeStamp", EmitDefaultValue = false)]
        public DateTime TimeStamp { get; set; }

        [DataMember(Name = "nodes")]
        public List<ManagedNodeDetails> Nodes { get; set; }
    }
}
