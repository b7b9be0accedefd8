using System;
using System.Runtime.Serialization;

namespace ValteMex.JobEngine.Security
{
    /// <summary>
    /// A credential handed to a job with its description; <see cref="Data"/> holds the credential in the form the job reads.
    /// </summary>
    [Serializable]
    [DataContract(Name = "CredentialBase", Namespace = "http://schemas.valtemex.com/2009/07/Poller")]
    public class CredentialBase
    {
        /// <summary>
        /// The credential's serialized content.
        /// </summary>
        [DataMember(Name = "Data", IsRequired = false)]
        public string Data { get; set; }
    }
}
