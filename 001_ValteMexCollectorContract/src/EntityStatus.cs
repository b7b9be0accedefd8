namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Values defining Entity status. 
    /// </summary>
    /// <remarks>
    /// Entity status is bit field where following values are bit positions of individual flags.
    /// </remarks>
    public static class EntityStatus
    {
        /// <summary>
        /// 0: Entity status is unknows (it hasn't been polled yet, polling wasn't successful)
        /// </summary>
        public const int Unknown = 0;

        /// <summary>
        /// 1: Entity is available.
        /// </summary>
        public const int Up = 1;

        /// <summary>
        /// 2: Entity is not availble (unreachable or agent down).
        /// </summary>
        public const int Down = 2;

        /// <summary>
        /// 3: Entity is available but its state is partially degraded.
        /// </summary>
        public const int Warning = 3;

        /// <summary>
        /// 4: Entity has been shut down.
        /// </summary>
        public const int Shutdown = 4;

        /// <summary>
        /// 5: Entity is run in test environment.
        /// </summary>
        public const int Testing = 5;

        /// <summary>
        /// 6: Entity is pending on an external event.
        /// </summary>
        public const int Dormant = 6;

        /// <summary>
        /// 7: The Entity is not available on the monitored system.
        /// </summary>
        public const int Notpresent = 7;

        /// <summary>
        /// 8: Entity is down as a result of the failure of one or more of the lower layer entities
        /// </summary>
        public const int Lowerlayerdown = 8;

        /// <summary>
        /// 9: Entity is unmanaged due licensing
        /// </summary>
        public const int Unmanaged = 9;

        /// <summary>
        /// 10: Entity is unplugged on hardware level.
        /// </summary>
        public const int Unplugged = 10;

        /// <summary>
        /// 11: Entity is external in terms of licensing.
        /// </summary>
        public const int External = 11;

        /// <summary>
        /// 12: Entity is unreachable from polling engine, but device is up (from other polling engine)
        /// </summary>
        public const int Unreachable = 12;
    }
}
