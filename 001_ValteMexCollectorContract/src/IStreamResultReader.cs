using System.IO;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Provide method to get stream object for reading results.
    /// </summary>
    public interface IStreamResultReader
    {
        /// <summary>
        /// Gets the associated stream.
        /// </summary>
        /// <returns></returns>
        Stream GetStream();
    }
}
