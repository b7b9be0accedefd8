// Stand-in for the Orion server's licence source. It lists the extension modules installed in the
// Orion database (table ModuleExtensions) and licenses none of them: every question is refused.
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using ValteMex.Orion.Common;

namespace ValteMex.Orion.Core.Licensing
{
    public class LicenseManager
    {
        public List<string> GetModules()
        {
            var modules = new List<string>();
            using (SqlCommand command = SqlHelper.GetTextCommand("SELECT ModuleName FROM ModuleExtensions ORDER BY ModuleName"))
            using (IDataReader reader = SqlHelper.ExecuteReader(command))
            {
                while (reader.Read())
                    modules.Add(reader.GetString(0));
            }
            return modules;
        }

        /// <summary>
        /// No licence is installed with this stand-in, so no module is licensed.
        /// </summary>
        public bool IsModuleLicensed(string moduleName)
        {
            return false;
        }
    }
}
