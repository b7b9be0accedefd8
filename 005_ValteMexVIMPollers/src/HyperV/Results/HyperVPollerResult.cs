/*
 * Holds the result of a Hyper-V poll: one host, with its platform preset to Hyper-V, and its
 * virtual machines, both as data contract members whose setters reject null. When the machine
 * count reaches a configured limit, Compress serializes the list to XML, compresses that text into
 * a byte array and swaps in an empty list. Decompress reverses this and clears the byte array.
 * While the byte array is set, VirtualMachines is empty until Decompress runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.VIM.Common;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Common.Helpers;
using ValteMex.Orion.Common;

namespace ValteMex.VIM.Pollers.HyperV.Results
{
    [Serializable]
    [DataContract(Name = "HyperVPollerResult", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
    public class HyperVPollerResult : PollerResultBase
    {
        /// <summary>
        /// Read once per type from configuration, with a default of 1000. With that default, 999
        /// machines stay uncompressed and 1000 are compressed.
        /// </summary>
        private static readonly int CompressionLimit = ConfigSettingHelper.GetInt("VMCountLimitForCompression", 1000);

        private Host _hyperVHost;
        private IList<VirtualMachine> _virtualMachines;

        public HyperVPollerResult()
        {
            _hyperVHost = new Host() { Platform = VirtualizationPlatform.HyperV };
            _virtualMachines = new List<VirtualMachine>();
        }

        [DataMember]
        public Host HyperVHost
        {
            get { return _hyperVHost; }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }

                _hyperVHost = value;
            }
        }

        [DataMember]
        public IList<VirtualMachine> VirtualMachines
        {
            get { return _virtualMachines; }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }

                _virtualMachines = value;
            }
        }

        [DataMember]
        public byte[] CompressedVirtualMachines { get; set; }

        // In order to avoid causing a DOS by passing large amounts of data across the Wcf pipes,
        // only attempt compression for large results.
        public void Compress()
        {
            if (VirtualMachines == null || VirtualMachines.Count < CompressionLimit)
            {
                return;
            }
            
            var serializedVirtualMachines = ContractSerializer.ToXmlString(VirtualMachines);

            CompressedVirtualMachines = CompressorHelper.CompressString(serializedVirtualMachines);
            // An empty list rather than null keeps the setter's non-null rule, and the machines
            // remain only in the compressed bytes.
            VirtualMachines = new List<VirtualMachine>();
        }

        public void Decompress()
        {
            if (CompressedVirtualMachines == null)
            {
                return;
            }

            var serializedVirtualMachines = CompressorHelper.DecompressString(CompressedVirtualMachines);

            // Cleared first, so a second Decompress call returns at once instead of deserializing
            // again.
            CompressedVirtualMachines = null;
            VirtualMachines = ContractSerializer.FromXmlString<IList<VirtualMachine>>(serializedVirtualMachines);
        }
    }
}
