/*
 * Provides the XML namespace shared by every data contract in these models.
 */
namespace ValteMex.MSP.Topology.Models
{
    public static class Constants
    {
        /// <summary>
        /// Changing this value renames every contract and breaks exchange with peers that still use
        /// the old namespace.
        /// </summary>
        public const string SerializationNamespace = "http://schemas.example/2018/msp/network/discovery";
    }
}
