/*
 * Outcome of polling one UCS manager, filled by GetUcsObjects. Public fields and the parameterless
 * constructor let XmlSerializer write it. On failure ResultType is Failed and ErrorMessage is set,
 * while lists filled before the failure are kept.
 */
#region

using System;
using System.Collections.Generic;
using ValteMex.NPM.UCS;

#endregion

namespace ValteMex.NPM.Jobs {
  public class UcsResult {
    public ManagedObject Manager;
    public List<ManagedObject> Blades;
    public List<ManagedObject> Chassis;
    public List<ManagedObject> Psus;
    public List<ManagedObject> Fans;
    public List<ManagedObject> Switches;
    public List<ManagedObject> Events;
    public List<ManagedObject> MgmtIfs;
    public List<ManagedObject> ChassisToSwitch;
    public UcsResultType ResultType;
    public DateTime ResponseTime;
    public string ErrorMessage;

    public UcsResult() {}
  }
}
