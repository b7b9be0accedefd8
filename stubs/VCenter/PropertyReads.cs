// Stand-in for a vCenter Server or ESX host's web services, continued: the property collector's
// RetrieveProperties, answered from the inventory file's <object type="…" id="…"> elements, each
// holding <property path="…" [type="…"]> values (the value's XML as the server would send it).
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace ValteMex.Stubs.VCenter
{
    public partial class VCenterServer
    {
        private static readonly XNamespace Xsd = "http://www.w3.org/2001/XMLSchema";

        private void AddPropertyReads()
        {
            Handlers.Add("RetrieveProperties", RetrieveProperties);
        }

        /// <summary>
        /// For each property spec, every inventory object of its type with those of its properties the
        /// spec's path set names (all of them when it names none). The session must be logged in.
        /// </summary>
        private object RetrieveProperties(XElement request, HttpListenerContext context)
        {
            RequireSession(context);
            var found = new List<XElement>();
            foreach (XElement spec in request.Elements(Vim + "specSet").Elements(Vim + "propSet"))
            {
                string type = (string)spec.Element(Vim + "type");
                var paths = new HashSet<string>(spec.Elements(Vim + "pathSet").Select(p => p.Value));
                foreach (XElement item in Inventory.Elements("object").Where(o => (string)o.Attribute("type") == type))
                {
                    found.Add(new XElement(Vim + "returnval",
                        MoRef("obj", type, (string)item.Attribute("id")),
                        item.Elements("property")
                            .Where(p => paths.Count == 0 || paths.Contains((string)p.Attribute("path")))
                            .Select(p => new XElement(Vim + "propSet",
                                new XElement(Vim + "name", (string)p.Attribute("path")),
                                new XElement(Vim + "val", new XAttribute(XNamespace.Xmlns + "xsd", Xsd),
                                    new XAttribute(Xsi + "type", (string)p.Attribute("type") ?? "xsd:string"),
                                    p.HasElements ? (object)p.Elements().Select(InVim) : p.Value)))));
                }
            }
            return found;
        }

        /// <summary>
        /// The element and its descendants in the urn:vim25 namespace.
        /// </summary>
        private static XElement InVim(XElement element)
        {
            return new XElement(Vim + element.Name.LocalName, element.Attributes(),
                element.HasElements ? (object)element.Elements().Select(InVim) : element.Value);
        }
    }
}
