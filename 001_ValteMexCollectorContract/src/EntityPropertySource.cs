using System;    
    
namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Entity property source determines who can change the property value.
    /// </summary>
    [Flags]
    internal enum EntityPropertySource
    {
        /// <summary>
        /// No one can change the property value.
        /// </summary>
        None = 0,

        /// <summary>
        /// Only data processing can change the property value.
        /// </summary>
        DataProcessing = 1,

        /// <summary>
        /// Only the data provider can change the property value.
        /// </summary>
        DataProvider = 2,
    }
}
