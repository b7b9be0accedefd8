/*
 * Serializable details about one polling run, passed with each module's result to
 * ProcessPollingResult.
 */
using System;
using ValteMex.VIM.Common.Models;

namespace ValteMex.VIM.Contract
{
    [System.Serializable] 
    public class VmwareJobResultContext
    {
        public DateTime RetrieveTime { get; set; }
        public InfrastructureType PollingInfrastructureType { get; set; }
        public int NodeId { get; set; }
        public PollingTask PollingTask { get; set; }
    }
}
