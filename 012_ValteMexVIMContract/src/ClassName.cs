/*
 * Attribute holding the class name that VMwareClassDescription reads from a polled entity type.
 */
using System;

namespace ValteMex.VIM.Contract
{
    public class ClassName : System.Attribute
    {
        public string Name { get; set; }

        public ClassName(string className)
        {
            this.Name = className;
        }
    }
}
