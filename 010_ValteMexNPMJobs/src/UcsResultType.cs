/*
 * Success is the default value, so GetUcsObjects sets the outcome explicitly on every path.
 */
namespace ValteMex.NPM.Jobs {
  public enum UcsResultType {
    Success,
    Failed
  }
}
