/*
 * Builds a configResolveDns request that lists one or more distinguished names inside inDns, each
 * as a dn element with a value attribute, along with the hierarchical flag. The single-DN
 * constructors default to non-hierarchical.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    public class ResolveByDnMessage : UcsMessage
    {
        private readonly IEnumerable<string> _names;

        public ResolveByDnMessage(string distinguishedName)
            : this(new[] { distinguishedName }, false)
        {
        }

        public ResolveByDnMessage(string distinguishedName, bool hierarchical)
            : this(new[] { distinguishedName }, hierarchical)
        {
        }

        public ResolveByDnMessage(IEnumerable<string> distinguishedNames, bool hierarchical)
        {
            _names = distinguishedNames;
            Hierarchical = hierarchical;
        }

        protected override XElement GetMessage()
        {
            // The query is consumed immediately by the XElement constructor. A null sequence
            // throws ArgumentNullException, and an empty one produces an empty inDns element.
            IEnumerable<XElement> dnElts = from name in _names select new XElement("dn", new XAttribute("value", name));

            return new XElement("configResolveDns",
                new XAttribute("inHierarchical", Hierarchical), new XElement("inDns", dnElts));
        }
    }
}
