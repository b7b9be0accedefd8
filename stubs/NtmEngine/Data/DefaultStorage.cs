// Stand-in for the NTM engine's storage over its SQL Server Compact file (here SQLite).
using Mono.Data.Sqlite;

namespace ValteMex.NTM.Data.Storages
{
    public class DefaultStorage
    {
        private readonly SqlCeConnectionProvider _provider;

        public DefaultStorage(SqlCeConnectionProvider provider)
        {
            _provider = provider;
        }

        internal SqliteCommand CreateCommand(string sql, params object[] values)
        {
            var command = _provider.Connection.CreateCommand();
            command.CommandText = sql;
            for (var i = 0; i < values.Length; i++)
            {
                command.Parameters.AddWithValue("@p" + i, values[i]);
            }
            return command;
        }
    }
}
