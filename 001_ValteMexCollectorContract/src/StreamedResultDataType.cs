/*
 * Lists the types of streamed result data: ByteArray is 0 and String is 1.
 */
namespace ValteMex.Collector.Contract
{
    public enum StreamedResultDataType
    {
        ByteArray,
        String
    }
}
