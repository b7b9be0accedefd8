using System;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Class represents Polling Engine
    /// </summary>
    public class PollingEngine : IPollingEngine2
    {
        /// <summary>
        /// Class represents Polling Engine
        /// </summary>
        /// <param name="engineID">Represents Polling engine ID</param>
        /// <param name="hostName">Represents Polling engine name</param>
        /// <param name="ipAddress">Represents IP address of Polling engine</param>
        public PollingEngine(int engineID, string hostName, string ipAddress)
            : this(engineID, hostName, ipAddress, false)
        {
        }

        /// <summary>
        /// Class represents Polling Engine
        /// </summary>
        /// <param name="engineID">Represents Polling engine ID</param>
        /// <param name="hostName">Represents Polling engine name</param>
        /// <param name="ipAddress">Represents IP address of Polling engine</param>
        /// <param name="isFree">Determines whether polling engine is free or licensed.</param>
        public PollingEngine(int engineID, string hostName, string ipAddress, bool isFree)
        {
            // Empty strings are rejected too, yet reported as ArgumentNullException.
            if (string.IsNullOrEmpty(hostName)) throw new ArgumentNullException("hostName");
            if (string.IsNullOrEmpty(ipAddress)) throw new ArgumentNullException("ipAddress");

            ID = engineID;
            HostName = hostName;
            IPAddress = ipAddress;
            IsFree = isFree;
            // Every engine starts with one scale license; callers change it through the setter.
            ScaleLicenses = 1;
        }

        public int ID { get; set; }
        public string HostName { get; set; }
        public string IPAddress { get; set; }

        /// <summary>
        /// Not set by either constructor, so new engines are local until a caller sets it.
        /// </summary>
        public bool IsRemote { get; set; }

        /// <summary>
        /// Polling engine is free or licensed.
        /// </summary>
        public bool IsFree { get; set; }

        /// <summary>
        /// Engine's scale licenses.
        /// </summary>
        public int ScaleLicenses { get; set; }

        /// <summary>
        /// IsRemote and ScaleLicenses are not included in this text.
        /// </summary>
        public override string ToString()
        {
            return string.Format("ID: {0}, HostName: {1}, IPAddress: {2}, IsFree: {3}", this.ID, this.HostName, this.IPAddress, this.IsFree);
        }
    }
}
