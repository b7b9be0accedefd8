/*
 * Plain data record that pairs a chassis DN with a switch DN under one manager node id.
 */
namespace ValteMex.NPM.UCS
{
    public class UCSChassisToSwitch
    {
        public int ManagerNodeID;
        public string ChassisDN;
        public string SwitchDN;
    }
}
