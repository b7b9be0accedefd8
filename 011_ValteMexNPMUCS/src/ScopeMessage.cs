using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    /// <summary>
    /// Queries within the scope of a dn, optionally only for one class.
    /// </summary>
    public class ScopeMessage : UcsMessage
    {
        private readonly string _distringuishedName;
        private readonly string _classId;

        public ScopeMessage(string distringuishedName, string classId)
            : this(distringuishedName, classId, false)
        {
        }

        public ScopeMessage(string distringuishedName, string classId, bool hierarchical)
        {
            _distringuishedName = distringuishedName;
            _classId = classId;
            Hierarchical = hierarchical;
        }

        /// <summary>
        /// dn and inClass are left out when null or empty, so a request may carry only
        /// inHierarchical.
        /// </summary>
        private IEnumerable<object> GetAttributes()
        {
            yield return new XAttribute("inHierarchical", Hierarchical);

            if(!String.IsNullOrEmpty(_distringuishedName)){
                yield return new XAttribute("dn",_distringuishedName);
            }

            if(!String.IsNullOrEmpty(_classId)){
                 yield return new XAttribute("inClass",_classId);
            }
        }

        protected override XElement GetMessage()
        {
            return new XElement("configScope", GetAttributes().ToArray());
        }
    }
}
