/*
 * Settings for a UcsJob; ExecuteInternal walks Requests, one poll per entry.
 */
#region

using System.Collections.Generic;
using System.Xml.Serialization;

#endregion

namespace ValteMex.NPM.Jobs {
  public class UcsJobDescription {
    public int Timeout;

    public int EventsHistoryMinutes;

    public List<UcsRequest> Requests;

  }
}
