// Stand-in for the Orion server's shared credential store: credentials of each owner kept in the
// Orion database (table Credential), the password encrypted for the current user.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Text;
using ValteMex.Orion.Common;
using ValteMex.Orion.Core.SharedCredentials.Credentials;

namespace ValteMex.Orion.Core.SharedCredentials
{
    public class CredentialManager
    {
        private const string SelectColumns = "SELECT ID, Name, Description, Username, Password FROM Credential WHERE CredentialOwner = @owner";

        public void AddCredential(string owner, UsernamePasswordCredential credential)
        {
            using (SqlCommand command = SqlHelper.GetTextCommand(
                "INSERT INTO Credential (Name, Description, CredentialType, CredentialOwner, Username, Password) " +
                "VALUES (@name, @description, @type, @owner, @username, @password); SELECT last_insert_rowid();"))
            {
                AddValues(command, owner, credential);
                credential.ID = Convert.ToInt32(SqlHelper.ExecuteScalar(command));
            }
        }

        public void UpdateCredential(string owner, UsernamePasswordCredential credential)
        {
            using (SqlCommand command = SqlHelper.GetTextCommand(
                "UPDATE Credential SET Name = @name, Description = @description, CredentialType = @type, Username = @username, Password = @password " +
                "WHERE ID = @id AND CredentialOwner = @owner"))
            {
                AddValues(command, owner, credential);
                command.Parameters.AddWithValue("@id", credential.ID.Value);
                if (SqlHelper.ExecuteNonQuery(command) == 0)
                    throw new ArgumentException(string.Format("Credential {0} of owner {1} does not exist.", credential.ID, owner));
            }
        }

        public void DeleteCredential(string owner, int id)
        {
            using (SqlCommand command = SqlHelper.GetTextCommand("DELETE FROM Credential WHERE ID = @id AND CredentialOwner = @owner"))
            {
                command.Parameters.AddWithValue("@id", id);
                command.Parameters.AddWithValue("@owner", owner);
                SqlHelper.ExecuteNonQuery(command);
            }
        }

        public void DeleteCredential(string owner, UsernamePasswordCredential credential)
        {
            DeleteCredential(owner, credential.ID.Value);
        }

        public T GetCredential<T>(string owner, int id) where T : UsernamePasswordCredential, new()
        {
            return GetCredential<T>(owner, id, false);
        }

        /// <summary>
        /// With ignoreDecryptErrors a credential whose password cannot be decrypted comes back
        /// marked IsBroken, without password; otherwise the decryption error is thrown.
        /// </summary>
        public T GetCredential<T>(string owner, int id, bool ignoreDecryptErrors) where T : UsernamePasswordCredential, new()
        {
            using (SqlCommand command = SqlHelper.GetTextCommand(SelectColumns + " AND ID = @id"))
            {
                command.Parameters.AddWithValue("@owner", owner);
                command.Parameters.AddWithValue("@id", id);
                List<T> found = Read<T>(command, owner, ignoreDecryptErrors);
                // null when the owner has no credential of that ID (the discovery plug-in skips such IDs)
                return found.Count == 0 ? null : found[0];
            }
        }

        public IEnumerable<T> GetCredentials<T>(string owner) where T : UsernamePasswordCredential, new()
        {
            return GetCredentials<T>(owner, false);
        }

        /// <summary>
        /// With includeBroken the credentials that cannot be decrypted are listed too, marked
        /// IsBroken; otherwise they are left out.
        /// </summary>
        public IEnumerable<T> GetCredentials<T>(string owner, bool includeBroken) where T : UsernamePasswordCredential, new()
        {
            using (SqlCommand command = SqlHelper.GetTextCommand(SelectColumns + " ORDER BY ID"))
            {
                command.Parameters.AddWithValue("@owner", owner);
                List<T> found = Read<T>(command, owner, true);
                if (!includeBroken)
                    found.RemoveAll(c => c.IsBroken);
                return found;
            }
        }

        public IEnumerable<T> GetCredentials<T>(string owner, string name) where T : UsernamePasswordCredential, new()
        {
            using (SqlCommand command = SqlHelper.GetTextCommand(SelectColumns + " AND Name = @name ORDER BY ID"))
            {
                command.Parameters.AddWithValue("@owner", owner);
                command.Parameters.AddWithValue("@name", name);
                List<T> found = Read<T>(command, owner, true);
                found.RemoveAll(c => c.IsBroken);
                return found;
            }
        }

        private static void AddValues(SqlCommand command, string owner, UsernamePasswordCredential credential)
        {
            command.Parameters.AddWithValue("@name", (object)credential.Name ?? DBNull.Value);
            command.Parameters.AddWithValue("@description", (object)credential.Description ?? DBNull.Value);
            command.Parameters.AddWithValue("@type", credential.GetType().FullName);
            command.Parameters.AddWithValue("@owner", owner);
            command.Parameters.AddWithValue("@username", (object)credential.Username ?? DBNull.Value);
            command.Parameters.AddWithValue("@password", credential.Password == null ? (object)DBNull.Value : Encrypt(credential.Password));
        }

        private static List<T> Read<T>(SqlCommand command, string owner, bool ignoreDecryptErrors) where T : UsernamePasswordCredential, new()
        {
            var result = new List<T>();
            using (IDataReader reader = SqlHelper.ExecuteReader(command))
            {
                while (reader.Read())
                {
                    var credential = new T
                    {
                        ID = Convert.ToInt32(reader["ID"]),
                        Name = reader["Name"] as string,
                        Description = reader["Description"] as string,
                        Owner = owner,
                        Username = reader["Username"] as string
                    };
                    string stored = reader["Password"] as string;
                    try
                    {
                        credential.Password = stored == null ? null : Decrypt(stored);
                    }
                    catch (Exception ex) when (ex is CryptographicException || ex is FormatException)
                    {
                        if (!ignoreDecryptErrors)
                            throw;
                        credential.IsBroken = true;
                    }
                    result.Add(credential);
                }
            }
            return result;
        }

        private static string Encrypt(string value)
        {
            return System.Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(value), null, DataProtectionScope.CurrentUser));
        }

        private static string Decrypt(string value)
        {
            return Encoding.UTF8.GetString(ProtectedData.Unprotect(System.Convert.FromBase64String(value), null, DataProtectionScope.CurrentUser));
        }
    }
}
