/*
 * Attribute naming the configuration file for an extension's sandbox domain.
 */
using System;

namespace ValteMex.VIM.Contract
{

    public class ExtensionSettingsAttribute : Attribute
    {
        public string ConfigurationFile { get; set; }

        public ExtensionSettingsAttribute()
        {
        }
    }

}
