using System;
using System.Globalization;
using Microsoft.Win32;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Collector settings.
    /// </summary>
    public static class Settings
    {
        private const string CollectorKey = @"SOFTWARE\ValteMex\Orion\Collector";

        /// <summary>
        /// Read once per process; registry changes take effect only after a restart.
        /// </summary>
        static Settings()
        {
            // A missing key means no collector settings, and the host is treated as the central
            // server.
            using (RegistryKey localMachineKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(CollectorKey))
            {
                // if there is not any settings, then it is central server
                if (localMachineKey == null)
                {
                    IsCentralServer = true;
                    UseGlobalAssemblyResolver = true;
                    return;
                }

                // A missing value defaults to 1 (true); any nonzero number is true, and a value
                // that does not parse as an integer makes the static constructor throw.
                IsCentralServer = Convert.ToInt32(localMachineKey.GetValue("IsCentralServer", 1), CultureInfo.InvariantCulture) != 0;
                UseGlobalAssemblyResolver = Convert.ToInt32(localMachineKey.GetValue("UseGlobalAssemblyResolver", 1), CultureInfo.InvariantCulture) != 0;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is central server.
        /// </summary>
        /// <value><c>true</c> if this instance is central server; otherwise, <c>false</c>.</value>
        public static bool IsCentralServer { get; private set; }

        /// <summary>
        /// Gets a value indicating whether to be used global assembly resolver for dynamical loaded assemblies.
        /// </summary>
        /// <value><c>true</c> to use global assembly resolver; otherwise, <c>false</c>.</value>
        public static bool UseGlobalAssemblyResolver { get; private set; }

        /// <summary>
        /// Gets a value indicating whether this instance has database access.
        /// </summary>
        /// <value><c>true</c> if this instance has database access; otherwise, <c>false</c>.</value>
        public static bool HasDatabaseAccess => true;
    }
}
