namespace ValteMex.VIM.Common.Models
{
    /// <summary>
    /// Product and version of a VMware endpoint, as read from its service content.
    /// </summary>
    public class AboutInfo
    {
        public string FullName { get; set; }
        public string ProductName { get; set; }
        public string ProductVersion { get; set; }
        public InfrastructureType InfrastuctureType { get; set; }
    }
}
