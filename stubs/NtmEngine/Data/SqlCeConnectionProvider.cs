// Stand-in for the NTM engine's SQL Server Compact connection provider: the store is an SQLite file
// (Mono.Data.Sqlite), made from the schema script when the file does not exist yet.
using System;
using System.IO;
using Mono.Data.Sqlite;

namespace ValteMex.NTM.Data
{
    public class SqlCeConnectionProvider : IDisposable
    {
        private readonly SqliteConnection _connection;

        /// <summary>
        /// Opens the store at path; when the file is missing and creationScriptPath names a script,
        /// the file is created and the script run on it. The password is not used: the stand-in's
        /// files are not encrypted.
        /// </summary>
        public SqlCeConnectionProvider(string path, string creationScriptPath, Func<string> password)
        {
            var create = !File.Exists(path);
            if (create && creationScriptPath == null)
            {
                throw new FileNotFoundException("The store file does not exist.", path);
            }

            _connection = new SqliteConnection("Data Source=" + path);
            _connection.Open();
            if (create)
            {
                using (var command = _connection.CreateCommand())
                {
                    command.CommandText = File.ReadAllText(creationScriptPath);
                    command.ExecuteNonQuery();
                }
            }
        }

        internal SqliteConnection Connection => _connection;

        public void Dispose()
        {
            _connection.Dispose();
        }
    }
}
