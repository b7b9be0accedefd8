using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace ValteMex.Orion.Topology.Common
{
    public class IPv4AddressComparer : IComparer<IPAddress>
    {
        public int Compare(IPAddress x, IPAddress y)
        {
            // Bytes come in network order; reversing them lets the little-endian BitConverter read
            // the numeric value.
            UInt32 first = BitConverter.ToUInt32(x.GetAddressBytes().Reverse().ToArray(), 0);
            UInt32 second = BitConverter.ToUInt32(y.GetAddressBytes().Reverse().ToArray(), 0);
            if (first != second)
                return first < second ? -1 : 1;
            else
                return 0;
        }
    }
}
