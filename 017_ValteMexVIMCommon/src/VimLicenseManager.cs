using System.Collections.Generic;
using System.Linq;
using ValteMex.Orion.Core.Licensing;

namespace ValteMex.VIM.Common
{
    /// <summary>
    /// Answers which VIM extension modules the Orion licence does not cover.
    /// </summary>
    public static class VimLicenseManager
    {
        public static List<string> GetUnlicensedModulesExtension()
        {
            var licenses = new LicenseManager();
            return licenses.GetModules().Where(module => !licenses.IsModuleLicensed(module)).ToList();
        }
    }
}
