/*
 * Maps a version string to a VmwareApiVersion, and checks one version against a required minimum.
 */
using System;
using ValteMex.VIM.Common.VMWareAPI;

namespace ValteMex.VIM.Contract
{
    public static class VmwareApiVersionHelper
    {
        /// <summary>
        /// Checks run in order, so more specific matches come first: "2.5u2" → Version25u2, "2.5.1"
        /// → Version25, "2.0" → Earlier25, "4.1" → Version41, and anything unmatched, such as "5.0"
        /// or "10.0", → Newer. A null value throws.
        /// </summary>
        public static VmwareApiVersion Get(string value)
        {

            if (value.Equals("2.5u2", StringComparison.InvariantCultureIgnoreCase))
            {
                return VmwareApiVersion.Version25u2;
            }
            if (value.StartsWith("2.5", StringComparison.InvariantCultureIgnoreCase))
            {
                return VmwareApiVersion.Version25;
            }
            if (value.StartsWith("4.0", StringComparison.InvariantCultureIgnoreCase))
            {
                return VmwareApiVersion.Version40;
            }
            if (value.StartsWith("4.1", StringComparison.InvariantCultureIgnoreCase))
            {
                return VmwareApiVersion.Version41;
            }
            if (value.StartsWith("0.", StringComparison.InvariantCultureIgnoreCase) ||
                value.StartsWith("1.", StringComparison.InvariantCultureIgnoreCase) ||
                value.StartsWith("2.", StringComparison.InvariantCultureIgnoreCase))
            {
                return VmwareApiVersion.Earlier25;
            }
            return VmwareApiVersion.Newer;
        }

        /// <summary>
        /// All accepts any version. Otherwise the enum values are compared as integers, and current
        /// passes when its value is at least required's.
        /// </summary>
        public static bool IsSupported(VmwareApiVersion current, VmwareApiVersion required)
        {
            if (required == VmwareApiVersion.All)
            {
                return true;
            }
            return ((int) current >= (int) required);
        }
    }
}
