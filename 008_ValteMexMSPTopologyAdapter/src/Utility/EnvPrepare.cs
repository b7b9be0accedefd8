/*
 * Readies the process for the topology engine once per process. It fills missing engine settings
 * with defaults in the AppDomain's data. It points the map storage, database script and role
 * configuration at a folder under the temp path. It then writes the embedded script and
 * configuration files there if they are not already present. TopologyScanner calls Prepare before
 * each job, and the static flag turns later calls into no-ops. The role path is set by reflection
 * on a static field of ConfigsLocationHolder, while the other locations go through AppDomain data.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Reflection;
using ValteMex.NTM.Common;

namespace ValteMex.MSP.Topology.Adapter.Utility
{
    static class EnvPrepare
    {
        /// <summary>
        /// Set only at the end of Prepare, so a call that throws leaves it false and the next call
        /// repeats the whole setup.
        /// </summary>
        private static bool _prepared;
        
        /// <summary>
        /// Looks up public and non-public static fields. A missing field makes GetField return
        /// null, and SetValue then throws NullReferenceException.
        /// </summary>
        private static void PokeConfigValue(string fieldName, string value)
        {
            var field = typeof(ConfigsLocationHolder).GetField(fieldName, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic);
            field.SetValue(null, value);
        }

        private static void WriteResource(string id, string path)
        {
            var assembly = Assembly.GetExecutingAssembly();
            // Resource names take the form of the assembly's root namespace plus the file name, so
            // Roles.cfg is read as ValteMex.MSP.Topology.Adapter.Roles.cfg.
            var resource = $"ValteMex.MSP.Topology.Adapter.{id}";
            // A missing resource returns a null stream, which makes the StreamReader constructor
            // throw ArgumentNullException.
            using (var stream = assembly.GetManifestResourceStream(resource))
            using (var reader = new StreamReader(stream))
            {
                File.WriteAllText(path, reader.ReadToEnd());
            }
        }
        
        private static void EnsureDefaultAppSettings()
        {
            // Values from app.config win; a default is used only for a key that app.config does
            // not define.
            foreach (var kvp in new Dictionary<string, string>
            {
                {"UseSysServices", "false"},
                {"NtmICMPTimeout", "5000"},
                {"NtmMaxSnmpReplies", "5"},
                {"NtmSnmpTimeout", "3000"},
                {"NtmSnmpRetries", "0"},
                {"NtmSnmpPort", "161"},
                {"NtmWmiRetryInterval", "1000"},
                {"NtmWmiRetries", "3"},
                {"NtmWMI_AutoCorrectRDNSInconsistency", "false"},
                {"NTMVIMTimeout", "3000"},
                {"NtmLimitSnmpGetTable", "true"},
                {"NtmMaxSnmpRows", "1000"},
            })
            {
                if (ConfigurationManager.AppSettings[kvp.Key] == null)
                {
                    // The runtime appSettings collection is read-only, so the default goes into the
                    // AppDomain's data, in memory only, where the engine reads it after app.config.
                    AppDomain.CurrentDomain.SetData(kvp.Key, kvp.Value);
                }
            }
        }

        public static void Prepare()
        {
            if (_prepared)
            {
                return;
            }

            // GetTempPath is per user, so each account gets its own folder.
            var location = Path.Combine(Path.GetTempPath(), "valtemex.msp.topology");
            var create = Path.Combine(location, "create.txt");
            var roles = Path.Combine(location, "roles.txt");
            var calculation = Path.Combine(location, "calculation.txt");

            EnsureDefaultAppSettings();
            
            // These locations are registered before the folder is created; nothing reads them
            // until the job runs.
            AppDomain.CurrentDomain.SetData("MapfilesStorage", location);
            AppDomain.CurrentDomain.SetData("DBScriptLocation", create);
            PokeConfigValue("RoleConfigFilePath", roles);

            if (!Directory.Exists(location))
            {
                Directory.CreateDirectory(location);
            }

            // Existing files are never overwritten, so a copy left by an earlier run is reused as
            // is.
            if (!File.Exists(create))
            {
                WriteResource("DatabaseCreation.sql", create);
            }

            if (!File.Exists(roles))
            {
                WriteResource("Roles.cfg", roles);
            }

            if (!File.Exists(calculation))
            {
                WriteResource("Calculation.cfg", calculation);
            }
            
            _prepared = true;
        }
    }
}
