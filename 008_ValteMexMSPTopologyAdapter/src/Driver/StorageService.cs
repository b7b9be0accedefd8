using System;
using System.IO;
using ValteMex.JobEngine.Streaming;

namespace ValteMex.MSP.Topology.Adapter.Driver
{
    /// <summary>
    /// Acts as result storage that keeps only the bytes of the most recently closed stream, for the
    /// caller to read afterwards.
    /// </summary>
    class StorageService : IJobResultStorage
    {
        public byte[] LastStream { get; set; }
        
        public Stream CreateStream(string streamName)
        {
            // The stream name is ignored, and each closed stream replaces LastStream.
            return new HistoryStream(s => { LastStream = s.ToArray(); });
        }

        private class HistoryStream : MemoryStream
        {
            private readonly Action<MemoryStream> _onClose;

            public HistoryStream(Action<MemoryStream> onClose)
            {
                _onClose = onClose;
            }

            /// <summary>
            /// Stream.Dispose calls Close, so a using block over the stream also captures the
            /// bytes.
            /// </summary>
            public override void Close()
            {
                _onClose(this);
                base.Close();
            }
        }
    }
}
