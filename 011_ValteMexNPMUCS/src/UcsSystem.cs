using System;
using System.Collections.Generic;
using System.Linq;

namespace ValteMex.NPM.UCS
{
    /// <summary>
    /// Queries one controller through a shared connection; every query goes out as a separate
    /// request.
    /// </summary>
    public class UcsSystem
    {
        private IUcsConnection _connection;

        public UcsSystem(IUcsConnection connection)
        {
            _connection = connection;
        }

        public UCSConnectionStatusEnum TryConnect()
        {
            return _connection.TryConnect();
        }

        public static string CreateFullIP(string IP, int port)
        {
            return String.Format("{0}:{1}", IP, port);
        }

        public IEnumerable<ManagedObject> QueryByClass(string classId)
        {
            var message = new ResolveByClassMessage(classId);
            var objects = message.Send(_connection);
            return objects;
        }

        /// <summary>
        /// Asks for event records whose created value is at or after lastTime, in sortable format
        /// such as "2020-01-02T03:04:05", with no time zone suffix.
        /// </summary>
        public IEnumerable<ManagedObject> GetEventsFromTime(DateTime lastTime)
        {
            var message = new ResolveByClassWithFilterMessage(UCSClasses.eventRecord, UCSFilterTypes.ge,
                                                              UcsAttributes.EventRecord.created, lastTime.ToString("s"));
            var objects = message.Send(_connection);
            return objects;
        }

        public IEnumerable<ManagedObject> GetSwitches()
        {
            var switches = QueryByClass(UCSClasses.networkElement);
            return switches;
        }

        public IEnumerable<ManagedObject> GetChassis()
        {
            var chassisList = QueryByClass(UCSClasses.equipmentChassis);
            return chassisList;
        }

        public IEnumerable<ManagedObject> GetBlades()
        {
            var blades = QueryByClass(UCSClasses.computeBlade);
            return blades;
        }

        public IEnumerable<ManagedObject> GetAllPsus()
        {
            var psuClassID = UCSClasses.equipmentPsu;
            var psus = QueryByClass(psuClassID);
            return psus;
        }

        public IEnumerable<ManagedObject> GetAllFans()
        {
            var fanClassID = UCSClasses.equipmentFan;
            var fans = QueryByClass(fanClassID);
            return fans;
        }

        public IEnumerable<ManagedObject> GetMgmtIf()
        {
            var mgmt = QueryByClass(UCSClasses.EthIf);
            return mgmt;
        }

        public ManagedObject GetManager() 
        {
            var manager = QueryByClass(UCSClasses.topSystem);
            // Throws if the controller returns no topSystem object.
            return manager.First();
        }

        /// <summary>
        /// Fetches every PSU from the controller and filters on the client side, so each call costs
        /// a full class query.
        /// </summary>
        public IEnumerable<ManagedObject> GetPsusByDn(string dn)
        {
            var psuClassID = UCSClasses.equipmentPsu; 
            IEnumerable<ManagedObject> psu_objects = QueryByClass(psuClassID);
            var filteredPsus = GetObjectsByDN(psu_objects, dn);

            return filteredPsus;
        }

        public IEnumerable<ManagedObject> GetFansByDn(string dn)
        {
            var fanClassID = UCSClasses.equipmentFan;
            var fans = QueryByClass(fanClassID);
            var filteredFans = GetObjectsByDN(fans, dn);

            return filteredFans;
        }

        public IEnumerable<ManagedObject> GetFabricChassisEp()
        {
            var fep = QueryByClass("fabricChassisEp");
            return fep;
        }

        /// <summary>
        /// Keeps items whose dn starts with all segments of dn. "sys/chassis-1" matches
        /// "sys/chassis-1/psu-2" and the chassis itself, but not "sys/chassis-10".
        /// </summary>
        public static IEnumerable<ManagedObject> GetObjectsByDN(IEnumerable<ManagedObject> items, string dn)
        {
            var filtered = items.Where(i => IsDescendantDN(i.DistinguishedName, dn)).ToList();
            return filtered;
        }

        /// <summary>
        /// The first argument is the dn that must contain the second as a prefix, compared segment
        /// by segment.
        /// </summary>
        public static bool IsDescendantDN(string child, string parentDn)
        {
            var childParts = ParseDN (child);
            return IsDescendantDN (childParts, parentDn);
        }

        private static bool IsDescendantDN(List<String> childParts, string parentDn)
        {
            var parentParts = ParseDN(parentDn);

            // A shorter dn can never sit below a longer one.
            if (childParts.Count < parentParts.Count)
            {
                return false;
            }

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
            return dn.Split('/').ToList();
        }

        /// <summary>
        /// "sys/chassis-1" gives "chassis-1"; a dn without a slash gives an empty string.
        /// </summary>
        public static string GetLastSegmentFromDN(string dn)
        {
            int index = dn.LastIndexOf('/');
            if (index < 0) { return String.Empty; }
            return dn.Substring(index + 1);
        }

        public static string GetSwitchDNByID(string switchid)
        {
            return string.Format("sys/switch-{0}", switchid);
        }

        public static string GetChassisDNByID(string chassisid)
        {
            return string.Format("sys/chassis-{0}", chassisid);
        }
    }
}
