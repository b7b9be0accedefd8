namespace ValteMex.NTM.Common
{
    /// <summary>
    /// Where the engine finds its configuration files; the host sets the paths before a job runs.
    /// </summary>
    public class ConfigsLocationHolder
    {
        public static string RoleConfigFilePath;
    }
}
