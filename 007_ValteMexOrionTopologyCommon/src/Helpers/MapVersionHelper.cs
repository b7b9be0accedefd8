/*
 * Compares two dotted version strings using System.Version and reports whether the first is older
 * than, newer than or equal to the second. Empty input throws ArgumentException, and malformed
 * text throws from the Version constructor.
 */
using System;

namespace ValteMex.Orion.Topology.Common.Helpers
{
    public static class MapVersionHelper
    {
        public static VersionCheckResult CompareMapVersions(string firstVersion, string secondVersion)
        {
            if (string.IsNullOrEmpty(firstVersion))
            {
                throw new ArgumentException("fromVersion");
            }

            if (string.IsNullOrEmpty(secondVersion))
            {
                throw new ArgumentException("toVersion");
            }

            // Components are compared in order, and an absent component ranks below zero, so "1.2"
            // counts as older than "1.2.0".
            Version mapVersion = new Version(firstVersion);
            Version actualVersion = new Version(secondVersion);

            var result = mapVersion.CompareTo(actualVersion);
            if (result < 0)
            {
                return VersionCheckResult.Older;
            }
            if (result > 0)
            {
                return VersionCheckResult.Newer;
            }

            return VersionCheckResult.Equals;
        }
    }
}
