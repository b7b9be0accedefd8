/*
 * Declares the operations for adding, reading, updating and deleting Credential objects. It holds
 * no state or logic, so how corrupted entries are detected and filtered depends entirely on the
 * implementing class.
 */
using System.Collections.Generic;
using ValteMex.VIM.Common.Models;

namespace ValteMex.VIM.Contract
{
    /// <summary>
    /// Manages encryption of Credential Passwords
    /// </summary>
    public interface IVimCredentialManager
    {
        void AddCredential(Credential credential);

        /// <summary>
        /// Deletion is offered both by id and by the object itself.
        /// </summary>
        void DeleteCredential(long credentialId);

        void DeleteCredential(Credential credential);

        Credential GetCredential(long id);

        Credential GetCredentialCorruptedIncluded(long id);

        IEnumerable<Credential> GetCredentials();

        IEnumerable<Credential> GetCredentialsCorruptedIncluded();

        IEnumerable<Credential> GetCredentials(string name);

        IEnumerable<Credential> GetCredentials(IEnumerable<Credential> credentials);

        IEnumerable<Credential> GetCredentialsCorruptedIncluded(IEnumerable<Credential> credentials);

        void UpdateCredential(Credential credential);

        /// <summary>
        /// Verifies the existence of corrupted creds.
        /// </summary>
        /// <returns></returns>
        bool ExistsCorruptedCredentials();
    }
}
