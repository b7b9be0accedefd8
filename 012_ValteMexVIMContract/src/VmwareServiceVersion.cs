using System.Collections.Generic;

namespace ValteMex.VIM.Contract
{   
    /// <summary>
    /// List of ESX(i) service supported
    /// </summary>
    public enum VmwareServiceVersion
    {
        /// <summary>
        /// Explicit values keep the mapping fixed if members are reordered.
        /// </summary>
        Vim2 = 0,
        Vim25 = 1
    }
}
