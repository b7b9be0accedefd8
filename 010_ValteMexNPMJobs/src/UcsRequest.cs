/*
 * Address and login for one UCS manager; GetUcsObjects combines IP and Port and connects with
 * these fields.
 */
#region

using System.Xml.Serialization;

#endregion

namespace ValteMex.NPM.Jobs {
  public class UcsRequest {
    public int Port;

    public string IP;

    public int UCSManagerNodeID;

    public string Login;

    public string Password;

    public bool UseSSL;
  }
}
