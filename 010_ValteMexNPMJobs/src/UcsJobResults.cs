/*
 * Root object XML-serialized to the result stream; Results holds one entry per request.
 */
#region

using System.Collections.Generic;

#endregion

namespace ValteMex.NPM.Jobs {
  public class UcsJobResults {
    public List<UcsResult> Results;

    public UcsJobResults() {}
  }
}
