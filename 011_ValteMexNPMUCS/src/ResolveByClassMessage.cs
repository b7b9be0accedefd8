/*
 * Builds a configResolveClasses request holding one classId element per requested class, plus the
 * hierarchical flag. The single-class constructors wrap the id in a one-item array and default to
 * non-hierarchical.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    public class ResolveByClassMessage : UcsMessage
    {
        private readonly IEnumerable<string> _names;

        public ResolveByClassMessage(string classId)
            : this(new[] { classId }, false)
        {
        }

        public ResolveByClassMessage(string classId, bool hierarchical)
            : this(new[] { classId }, hierarchical)
        {
        }

        public ResolveByClassMessage(IEnumerable<string> classIds, bool hierarchical)
        {
            _names = classIds;
            Hierarchical = hierarchical;
        }

        protected override XElement GetMessage()
        {
            // The XElement constructor enumerates this query at once. A null sequence throws
            // ArgumentNullException, and an empty one yields an empty inIds element.
            IEnumerable<XElement> classIdElts = from name in _names select new XElement("classId", new XAttribute("value", name));

            // The bool value is written as "true" or "false".
            return new XElement("configResolveClasses",
                new XAttribute("inHierarchical", Hierarchical), new XElement("inIds", classIdElts));
        }
    }
}
