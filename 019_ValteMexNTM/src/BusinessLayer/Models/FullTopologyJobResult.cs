using System;

namespace ValteMex.NTM.BusinessLayer.Models
{
    /// <summary>
    /// What a full topology job writes to its result stream (BinaryFormatter): the path of the
    /// store file that holds the discovered nodes, interfaces and connections.
    /// </summary>
    [Serializable]
    public class FullTopologyJobResult
    {
        public string FullPath { get; set; }
    }
}
