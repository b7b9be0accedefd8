// Stand-in for the Orion server's shared credential type for a user name and password.
namespace ValteMex.Orion.Core.SharedCredentials.Credentials
{
    public class UsernamePasswordCredential : Credential
    {
        public string Username { get; set; }
        public string Password { get; set; }

        /// <summary>
        /// True when the stored password could not be decrypted.
        /// </summary>
        public bool IsBroken { get; set; }
    }
}
