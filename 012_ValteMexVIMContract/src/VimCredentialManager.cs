/*
 * Maps the VIM credential model onto the shared credential store and keeps every record under the
 * "VIM" owner key. Each call reaches the store through a lazily created CredentialManager. Data is
 * converted to a UsernamePasswordCredential on the way in and back to the VIM model on the way
 * out. For a write with an ID greater than zero, the stored record is loaded first and its
 * description, name, username and password are overwritten; an ID of zero or less builds a fresh
 * record instead. The CorruptedIncluded variants and ExistsCorruptedCredentials pass true as the
 * store's extra flag, the same flag ConvertToSharedCredentials calls ignoreDecryptErrors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SharedCredentialsModule = ValteMex.Orion.Core.SharedCredentials;
using DataAccessModels = ValteMex.VIM.Common.Models;
using ValteMex.Orion.Core.SharedCredentials.Credentials;
using ValteMex.Logging;

namespace ValteMex.VIM.Contract
{
    public class VimCredentialManager : IVimCredentialManager
    {
        private SharedCredentialsModule.CredentialManager _sharedCredentialManager;
        private Object _sharedCredentialManagerLock = new Object();

        /// <summary>
        /// Creates the store client on first access, under a lock so concurrent callers share a
        /// single instance.
        /// </summary>
        private SharedCredentialsModule.CredentialManager SharedCredentialManager
        {
            get
            {
                lock (_sharedCredentialManagerLock)
                {
                    if (this._sharedCredentialManager == null)
                    {
                        this._sharedCredentialManager = new SharedCredentialsModule.CredentialManager();
                    }
                }
                return this._sharedCredentialManager;
            }
        }

        #region IVimCredentialManager Members
        /// <summary>
        /// An ID greater than zero goes through the load-and-overwrite path before the add. After
        /// the add, the shared record's ID is copied back onto the caller's object; Nullable.Value
        /// throws if that ID is still empty.
        /// </summary>
        public void AddCredential(DataAccessModels.Credential credential)
        {
            SharedCredentialsModule.Credentials.UsernamePasswordCredential sharedPwdCredential = ConvertToSharedCredentials(credential);

            SharedCredentialManager.AddCredential("VIM", sharedPwdCredential);

            credential.ID = sharedPwdCredential.ID.Value;
        }

        public void DeleteCredential(long credentialId)
        {
            // The long ID is narrowed to int, so only IDs within int range address a stored
            // record.
            SharedCredentialManager.DeleteCredential("VIM", (int)credentialId);
        }

        /// <summary>
        /// Deletes by passing the converted shared object rather than a bare ID. For an existing
        /// ID, this first loads the stored record.
        /// </summary>
        public void DeleteCredential(DataAccessModels.Credential credential)
        {
            SharedCredentialsModule.Credentials.UsernamePasswordCredential sharedPwdCredential = ConvertToSharedCredentials(credential);

            SharedCredentialManager.DeleteCredential("VIM", sharedPwdCredential);
        }

        public DataAccessModels.Credential GetCredential(long id)
        {
            return ConvertFromSharedCredentials(SharedCredentialManager.GetCredential<UsernamePasswordCredential>("VIM", (int)id));
        }

        /// <summary>
        /// Same as GetCredential, but with the store's extra flag set to true, so records that the
        /// plain read treats differently are also returned.
        /// </summary>
        public DataAccessModels.Credential GetCredentialCorruptedIncluded(Int64 id)
        {
            return ConvertFromSharedCredentials(SharedCredentialManager.GetCredential<UsernamePasswordCredential>("VIM", (int)id, true));
        }

        public IEnumerable<DataAccessModels.Credential> GetCredentials()
        {
            return ConvertFromSharedCredentials(SharedCredentialManager.GetCredentials<UsernamePasswordCredential>("VIM"));
        }

        public IEnumerable<DataAccessModels.Credential> GetCredentialsCorruptedIncluded()
        {
            return ConvertFromSharedCredentials(SharedCredentialManager.GetCredentials<UsernamePasswordCredential>("VIM", true));
        }


        /// <summary>
        /// Conversion copies Description into Name, so the name given here matches against what was
        /// stored as the description.
        /// </summary>
        public IEnumerable<DataAccessModels.Credential> GetCredentials(string name)
        {
            return ConvertFromSharedCredentials(SharedCredentialManager.GetCredentials<UsernamePasswordCredential>("VIM", name));
        }

        /// <summary>
        /// Fills Username and Password into the caller's own objects by looking up each one's ID,
        /// and returns the same sequence. If a lookup fails, that credential is logged and left
        /// unchanged, and the loop moves on.
        /// </summary>
        public IEnumerable<DataAccessModels.Credential> GetCredentials(IEnumerable<DataAccessModels.Credential> credentials)
        {
            foreach (DataAccessModels.Credential credential in credentials)
            {
                try
                {
                    DataAccessModels.Credential loadedCredential = this.GetCredential(credential.ID);
                    credential.Username = loadedCredential.Username;
                    credential.Password = loadedCredential.Password;
                }
                catch (Exception e)
                {
                    Log log = new Log();
                    log.ErrorFormat("Error when reading VIM credentials \"{0}\" (ID={1}): {2}", credential.Description,
                                    credential.ID, e);
                }
            }

            return credentials;
        }

        /// <summary>
        /// Same in-place fill as the overload above, but the reads include records the store flags
        /// as corrupted.
        /// </summary>
        public IEnumerable<DataAccessModels.Credential> GetCredentialsCorruptedIncluded(IEnumerable<DataAccessModels.Credential> credentials)
        {
            foreach (DataAccessModels.Credential credential in credentials)
            {
                try
                {
                    DataAccessModels.Credential loadedCredential = this.GetCredentialCorruptedIncluded(credential.ID);
                    credential.Username = loadedCredential.Username;
                    credential.Password = loadedCredential.Password;
                }
                catch (Exception e)
                {
                    Log log = new Log();
                    log.ErrorFormat("Error when reading VIM credentials \"{0}\" (ID={1}): {2}", credential.Description,
                                    credential.ID, e);
                }
            }

            return credentials;
        }

        /// <summary>
        /// Passes true as ignoreDecryptErrors, so the existing record is fetched with the same flag
        /// as the CorruptedIncluded reads before its fields are replaced.
        /// </summary>
        public void UpdateCredential(DataAccessModels.Credential credential)
        {
            SharedCredentialsModule.Credentials.UsernamePasswordCredential sharedPwdCredential = ConvertToSharedCredentials(credential, true);

            SharedCredentialManager.UpdateCredential("VIM", sharedPwdCredential);
        }

        private UsernamePasswordCredential ConvertToSharedCredentials(DataAccessModels.Credential credential)
        {
            return ConvertToSharedCredentials(credential, false);
        }

        /// <summary>
        /// Name and Description are both set from the VIM Description. The existing-record path
        /// needs the stored ID to be present in the store.
        /// </summary>
        private UsernamePasswordCredential ConvertToSharedCredentials(DataAccessModels.Credential credential, bool ignoreDecryptErrors)
        {
            SharedCredentialsModule.Credentials.UsernamePasswordCredential sharedPwdCredential;

            if(credential.ID > 0)
            {
                sharedPwdCredential = this.SharedCredentialManager.GetCredential<SharedCredentialsModule.Credentials.UsernamePasswordCredential>("VIM", (int)credential.ID, ignoreDecryptErrors);
                sharedPwdCredential.Description = credential.Description;
                sharedPwdCredential.Name = credential.Description;
                sharedPwdCredential.Password = credential.Password;
                sharedPwdCredential.Username = credential.Username;
            }
            else
            {

                SharedCredentialsModule.Credentials.UsernamePasswordCredential newCredential = new SharedCredentialsModule.Credentials.UsernamePasswordCredential();
                newCredential.Name = credential.Description;
                newCredential.Description = credential.Description;
                newCredential.Username = credential.Username;
                newCredential.Password = credential.Password;
                sharedPwdCredential = newCredential;
            }

            return sharedPwdCredential;
        }

        private DataAccessModels.Credential ConvertFromSharedCredentials(UsernamePasswordCredential credential)
        {
            return new DataAccessModels.Credential
            {
                ID = credential.ID.HasValue ? credential.ID.Value : 0,
                Description = credential.Description,
                Username = credential.Username,
                Password = credential.Password
            };
        }

        private List<DataAccessModels.Credential> ConvertFromSharedCredentials(IEnumerable<UsernamePasswordCredential> sharedCredentials)
        {
            List<DataAccessModels.Credential> vimCredentials = new List<DataAccessModels.Credential>();

            foreach (var sharedCredential in sharedCredentials)
            {
                vimCredentials.Add(ConvertFromSharedCredentials(sharedCredential));
            }

            return vimCredentials;
        }

        /// <summary>
        /// Reads every VIM record with the extra flag set, and returns true as soon as any of them
        /// reports IsBroken.
        /// </summary>
        public Boolean ExistsCorruptedCredentials()
        {
            var sharedCredentials = SharedCredentialManager.GetCredentials<SharedCredentialsModule.Credentials.UsernamePasswordCredential>("VIM", true);
            return sharedCredentials.Any(item => item.IsBroken);
        }
        #endregion
    }
}
