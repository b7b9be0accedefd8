/*
 * Wraps one connection and offers a query per object class, each building a resolve message and
 * sending it. DN-scoped lookups fetch the whole class, then keep only objects whose
 * slash-separated DN starts with the given segments. Static helpers split DNs, compare prefixes,
 * take the last segment and format switch and chassis DNs.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValteMex.NPM.UCS
{
    public class UcsSystem
    {
        /// <summary>
        /// Shared by every query. The message opens it on send when it reports not connected.
        /// </summary>
        private IUcsConnection _connection;

        public UcsSystem(IUcsConnection connection)
        {
            _connection = connection;
        }

        public UCSConnectionStatusEnum TryConnect()
        {
            return _connection.TryConnect();
        }

        /// <summary>
        /// Joins host and port with a colon; host "h" with port 443 gives "h:443".
        /// </summary>
        public static string CreateFullIP(string IP, int port)
        {
            return String.Format("{0}:{1}", IP, port);
        }

        public IEnumerable<ManagedObject> QueryByClass(string classId)
        {
            var message = new ResolveByClassMessage(classId);
            return message.Send(_connection);
        }

        public IEnumerable<ManagedObject> GetEventsFromTime(DateTime lastTime)
        {
            var message = new ResolveByClassWithFilterMessage(UCSClasses.eventRecord, UCSFilterTypes.ge,
                                                              UcsAttributes.EventRecord.created, lastTime.ToString("s"));
            return message.Send(_connection);
        }

        public IEnumerable<ManagedObject> GetSwitches()
        {
            return QueryByClass(UCSClasses.networkElement);
        }

        public IEnumerable<ManagedObject> GetChassis()
        {
            return QueryByClass(UCSClasses.equipmentChassis);
        }

        public IEnumerable<ManagedObject> GetBlades()
        {
            return QueryByClass(UCSClasses.computeBlade);
        }

        public IEnumerable<ManagedObject> GetAllPsus()
        {
            return QueryByClass(UCSClasses.equipmentPsu);
        }

        public IEnumerable<ManagedObject> GetAllFans()
        {
            return QueryByClass(UCSClasses.equipmentFan);
        }

        public IEnumerable<ManagedObject> GetMgmtIf()
        {
            return QueryByClass(UCSClasses.EthIf);
        }

        public ManagedObject GetManager() 
        {
            // First throws InvalidOperationException when no topSystem object is returned.
            return QueryByClass(UCSClasses.topSystem).First();
        }

        public IEnumerable<ManagedObject> GetPsusByDn(string dn)
        {
            // All PSUs are fetched and filtered locally, so the cost follows the total PSU count
            // rather than the size of the subtree.
            return GetObjectsByDN(QueryByClass(UCSClasses.equipmentPsu), dn);
        }

        public IEnumerable<ManagedObject> GetFansByDn(string dn)
        {
            return GetObjectsByDN(QueryByClass(UCSClasses.equipmentFan), dn);
        }

        public IEnumerable<ManagedObject> GetFabricChassisEp()
        {
            // The class id is a literal, since UCSClasses has no constant for it.
            return QueryByClass("fabricChassisEp");
        }

        public static IEnumerable<ManagedObject> GetObjectsByDN(IEnumerable<ManagedObject> items, string dn)
        {
            // ToList applies the filter now, so the returned list no longer depends on the source
            // sequence.
            return items.Where(i => IsDescendantDN(i.DistinguishedName, dn)).ToList();
        }

        public static bool IsDescendantDN(string child, string parentDn)
        {
            var childParts = ParseDN (child);
            return IsDescendantDN (childParts, parentDn);
        }

        private static bool IsDescendantDN(List<String> childParts, string parentDn)
        {
            var parentParts = ParseDN(parentDn);

            // A child with fewer segments cannot lie under the parent, and this check also keeps
            // the loop from indexing past childParts.
            if (childParts.Count < parentParts.Count)
            {
                return false;
            }

            // Segments are compared whole and with case-sensitive ordinal equality.
            // "sys/chassis-1" is under "sys" and under itself, but "sys/chassis-10" is not under
            // "sys/chassis-1", and "sys/" splits to ["sys",""], so nothing with a further named
            // segment counts as under it.
            for (int i = 0; i < parentParts.Count; i++)
            {
                if (childParts[i] != parentParts[i])
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns ['sys', 'chassis-1']
        /// </summary>
        /// <param name="dn"></param>
        /// <returns></returns>
        private static List<string> ParseDN(string dn)
        {
            // An empty string gives one empty segment, and a leading slash gives an empty first
            // segment.
            return dn.Split('/').ToList();
        }

        public static string GetLastSegmentFromDN(string dn)
        {
            int index = dn.LastIndexOf('/');
            // Unlike ManagedObject.RelativeDistinguishedName, a DN with no slash gives an empty
            // string here rather than the whole input.
            if (index < 0) { return String.Empty; }
            return dn.Substring(index + 1);
        }

        public static string GetSwitchDNByID(string switchid)
        {
            // The id is inserted as given, so "A" yields "sys/switch-A"; GetChassisDNByID builds
            // "sys/chassis-A" the same way.
            return string.Format("sys/switch-{0}", switchid);
        }

        public static string GetChassisDNByID(string chassisid)
        {
            return string.Format("sys/chassis-{0}", chassisid);
        }
    }
}
