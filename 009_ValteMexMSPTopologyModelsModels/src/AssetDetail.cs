/*
 * One name/value pair of asset information attached to a managed node, serialized under lowercase
 * member names.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class AssetDetail
    {
        [DataMember(Name = "id", EmitDefaultValue = false)]
        public string Id { get; set; }

        /// <summary>
        /// A null Order is left out of the output, while name and value are always written, even
        /// when null.
        /// </summary>
        [DataMember(Name = "order", EmitDefaultValue = false)]
        public int? Order { get; set; }

        [DataMember(Name = "name")]
        public string DisplayName { get; set; }

        [DataMember(Name = "value")]
        public object Value { get; set; }
    }
}
