/*
 * Builds a configResolveDn request for a single distinguished name. It adds an inFilter whose
 * child element is named after the filter type and tests a property of the given class against a
 * value.
 */
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    public class ResolveByDnsWithFilterMessage : UcsMessage
    {
        private readonly string _classId;
        private readonly string _dn;
        private readonly string _filterName;
        private readonly string _property;
        private readonly string _value;

        /// <summary>
        /// The dn argument comes first and classId second, unlike the class-filter message, which
        /// starts with the class.
        /// </summary>
        public ResolveByDnsWithFilterMessage(string dn, string classId, string filterName, string property, string value)
        {
            _classId = classId;
            _dn = dn;
            _filterName = filterName;
            _property = property;
            _value = value;
        }

        protected override XElement GetMessage()
        {
            XElement filter = new XElement("inFilter",
                new XElement(_filterName,
                    new XAttribute("class", _classId),
                    new XAttribute("property", _property),
                    new XAttribute("value", _value)
                )
            );

            // inHierarchical is written as false, and the base Hierarchical property is not read.
            return new XElement("configResolveDn",
                new XAttribute("inHierarchical", "false"),
                new XAttribute("dn", _dn),
                filter
            );
        }
    }
}
