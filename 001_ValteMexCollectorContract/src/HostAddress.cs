using System;
using System.Runtime.Serialization;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents host address.
    /// </summary>
    [Serializable]
    [DataContract(Name = "HostAddress", Namespace = "http://schemas.valtemex.com/2009/07/Poller")]
    public class HostAddress
    {
        /// <summary>
        /// Location of Host. Could be reference to specific host like NodeID, network address...
        /// Could also be reference to Location of set of host where based on property <see cref="AddressType"/> has different meaning
        /// Examples: 10.0.0.1, 3
        /// </summary>
        [DataMember(Name = "Address", IsRequired = false)]
        public string Address { get; set; }

        /// <summary>
        /// Type of the address
        /// .e.g. there will be more HostAddress with location NodeId =1, we need to know HostAddress for specific NodeId, so SpecificHost addresstype is used, beside it we could use LocationGroup even if nodeid =1, and job will be distributed to job engines present at the Location 1
        /// </summary>
        [DataMember(Name = "AddressType", IsRequired = false)]
        public AddressType AddressType { get; set; }

        public HostAddress()
        {
        }

        /// <summary>
        /// Only the address is checked for null; the parameterless form leaves both unset for
        /// serialization.
        /// </summary>
        public HostAddress(string address, AddressType addressType)
        {
            if (address == null)
            {
                throw new ArgumentNullException("address");
            }
            Address = address;
            AddressType = addressType;
        }
    }
}
