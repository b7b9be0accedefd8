/*
 * Three-way result of a version comparison, with Equals as the zero default.
 */
namespace ValteMex.Orion.Topology.Common.Helpers
{
    public enum VersionCheckResult
    {
        Equals = 0,
        Newer= 1,
        Older = 2
    }
}
