namespace ValteMex.VIM.Common.Models
{
    /// <summary>
    /// A VIM user name and password kept in the shared credential store.
    /// </summary>
    public class Credential
    {
        public long ID { get; set; }
        public string Description { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
    }
}
