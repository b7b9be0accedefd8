/*
 * Builds a configResolveClass request for one class. Its inFilter child element is named after the
 * filter type and carries class, property and value attributes, as in the ge filter on created
 * used for events.
 */
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    public class ResolveByClassWithFilterMessage : UcsMessage
    {
        private readonly string _classId;
        private readonly string _filterName;
        private readonly string _property;
        private readonly string _value;

        public ResolveByClassWithFilterMessage(string classId, string filterName, string property, string value)
        {
            _classId = classId;
            _filterName = filterName;
            _property = property;
            _value = value;
        }

        protected override XElement GetMessage()
        {
            // The caller's filter name becomes an element name, so it must be a valid XML name.
            // For "ge" the output is <inFilter><ge class=".." property=".."
            // value=".."/></inFilter>.
            XElement filter = new XElement("inFilter",
                new XElement(_filterName,
                    new XAttribute("class", _classId),
                    new XAttribute("property", _property),
                    new XAttribute("value", _value)
                )
            );

            // inHierarchical is written as false here, whatever the base Hierarchical property
            // holds.
            return new XElement("configResolveClass",
                new XAttribute("inHierarchical", "false"),
                new XAttribute("classId", _classId),
                filter
            );
        }
    }
}
