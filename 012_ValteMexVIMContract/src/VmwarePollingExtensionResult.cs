/*
 * Serializable result of one module: its name and a raw byte payload.
 */
using System;

namespace ValteMex.VIM.Contract
{
    [System.Serializable] 
    public class VmwarePollingExtensionResult
    {
        /// <summary>
        /// DistributePollingResults matches results to extensions by this name.
        /// </summary>
        public string ModuleName { get; set; }
        public byte[] Result { get; set; }

        public VmwarePollingExtensionResult()
        {
        }
    }
}
