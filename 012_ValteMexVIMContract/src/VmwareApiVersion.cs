using System.Collections.Generic;

namespace ValteMex.VIM.Contract
{
    /// <summary>
    /// List of ESX(i) API Versions (as in https://communities.vmware.com/docs/DOC-11033)
    /// </summary>
    public enum VmwareApiVersion
    {
        /// <summary>
        /// Underlying values are explicit; keep them stable if they are stored or compared.
        /// </summary>
        All = 0,
        /// <summary>
        /// Gaps leave room between versions, so ordering by value follows release order.
        /// </summary>
        Earlier25 = 10,
        Version25 = 25,
        Version25u2 = 26,
        Version40 = 40,
        Version41 = 41,
        Newer = 9999
    }
}
