/*
 * Wraps one returned object as its element type plus a map of string attributes. Its display name
 * comes from the "name" attribute and falls back to the "dn" path when that attribute is missing
 * or empty.
 */
using System;
using System.Xml.Serialization;

namespace ValteMex.NPM.UCS
{
    public class ManagedObject
    {
        public string Type { get; set; }
        public SerializableDictionary<string, string> Attributes;

        public string Name
        {
            get 
            {
                string name;
                // A missing key and an empty value both fall through to the DN.
                if (this.Attributes.TryGetValue("name", out name) && !string.IsNullOrEmpty(name))
                {
                    return name;
                }
                else
                {
                    return this.DistinguishedName;
                }
            }
        }

        public string DistinguishedName
        {
            get 
            {
                return this.Attributes["dn"];
            }
        }

        public string RelativeDistinguishedName
        {
            get
            {
                string dn = this.DistinguishedName;
                // For "sys/chassis-1" the last slash is at index 3, giving "chassis-1". With no
                // slash, LastIndexOf returns -1 and Substring(0) returns the whole DN.
                int index = dn.LastIndexOf('/');
                return dn.Substring(index + 1);
            }
        }

        public override string ToString()
        {
            return this.Name;
        }
    }
}
