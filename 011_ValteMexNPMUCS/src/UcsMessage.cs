/*
 * Base for request messages. Subclasses build the request element, and Send opens the connection
 * when it reports not connected, sends the element and turns each child of the reply's outConfigs
 * element into a ManagedObject.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    public abstract class UcsMessage
    {
        protected abstract XElement GetMessage();
        public bool Hierarchical { get; set; }

        public IEnumerable<ManagedObject> Send(IUcsConnection connection)
        {
            return Send(connection, GetMessage());
        }

        public IEnumerable<ManagedObject> Send(IUcsConnection connection, XElement msg)
        {
            // Open runs only when Connected reports false, so later sends reuse an open
            // connection.
            if (!connection.Connected())
            {
                connection.Open();
            }

            var xResponse = connection.Send(msg);
            // When the reply has no outConfigs element, Element returns null and the chained call
            // throws. ToArray performs all conversions now rather than on later enumeration.
            return xResponse.Element("outConfigs").Elements().Select(ManagedObjectFromXElement).ToArray();
        }

        static ManagedObject ManagedObjectFromXElement(XElement objElt)
        {
            var obj = new ManagedObject();
            obj.Type = objElt.Name.LocalName;
            // ToDictionary throws when two attributes share a local name, for example attributes
            // in different namespaces.
            var attrDict = objElt.Attributes().ToDictionary(a => a.Name.LocalName, a => a.Value);
            obj.Attributes = SerializableDictionary<string, string>.FromDictionary(attrDict);
            // The element name is also stored under "type", and it overwrites any attribute
            // literally named type.
            obj.Attributes["type"] = obj.Type;
            return obj;
        }
    }
}
