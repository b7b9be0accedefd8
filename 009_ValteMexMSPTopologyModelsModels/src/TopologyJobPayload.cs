/*
 * Wraps one job run: an encoded models string, the planned and actual start times, the end time
 * and the error state.
 */
using System;
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class TopologyJobPayload
    {
        [DataMember(Name = "encodedModels")]
        public string EncodedModels { get; set; }

        [DataMember(Name = "plannedStart")]
        public DateTime PlannedStart { get; set; }

        [DataMember(Name = "actualStart")]
        public DateTime ActualStart { get; set; }

        /// <summary>
        /// The JobEnd property is serialized as actualEnd.
        /// </summary>
        [DataMember(Name = "actualEnd")]
        public DateTime JobEnd { get; set; }

        /// <summary>
        /// A false IsError and a null ErrorMessage are left out, so a run without an error carries
        /// neither key.
        /// </summary>
        [DataMember(Name = "isError", EmitDefaultValue = false)]
        public bool IsError { get; set; }

        [DataMember(Name = "errorMessage", EmitDefaultValue = false)]
        public string ErrorMessage { get; set; }
    }
}
