/*
 * Builds a configScope request from a base DN and a class id, next to the hierarchical flag. Each
 * of the two is emitted as an attribute only when it is non-empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    public class ScopeMessage : UcsMessage
    {
        private readonly string _distinguishedName;
        private readonly string _classId;

        public ScopeMessage(string distinguishedName, string classId)
            : this(distinguishedName, classId, false)
        {
        }

        public ScopeMessage(string distinguishedName, string classId, bool hierarchical)
        {
            _distinguishedName = distinguishedName;
            _classId = classId;
            Hierarchical = hierarchical;
        }

        /// <summary>
        /// The iterator always yields inHierarchical first and drops dn or inClass when null or
        /// empty. For example, ("sys", null) yields only inHierarchical and dn="sys".
        /// </summary>
        private IEnumerable<object> GetAttributes()
        {
            yield return new XAttribute("inHierarchical", Hierarchical);

            if(!String.IsNullOrEmpty(_distinguishedName)){
                yield return new XAttribute("dn",_distinguishedName);
            }

            if(!String.IsNullOrEmpty(_classId)){
                 yield return new XAttribute("inClass",_classId);
            }
        }

        protected override XElement GetMessage()
        {
            // ToArray runs the iterator now, so the element gets its attributes as content.
            return new XElement("configScope", GetAttributes().ToArray());
        }
    }
}
