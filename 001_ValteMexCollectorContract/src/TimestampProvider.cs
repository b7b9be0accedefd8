/*
 * Returns the current UTC time from a virtual method that subclasses may override.
 */
using System;

namespace ValteMex.Collector.Contract
{
    internal class TimestampProvider
    {
        public virtual DateTime CreateTimestamp()
        {
            return DateTime.UtcNow;
        }
    }
}
