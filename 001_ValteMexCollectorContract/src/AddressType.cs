/*
 * Lists the kinds of address a value may hold, with None last.
 */
namespace ValteMex.Collector.Contract
{
    public enum AddressType
    {
        DnsFullyQualified,
        DnsHostName,
        IPV4,
        IPV6,
        NetBiosComputerName,
        None
    }
}
