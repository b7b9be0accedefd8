/*
 * Abstract base with no members; the protected constructor allows only derived types to be
 * created.
 */
namespace ValteMex.NPM.Jobs {
  public abstract class JobResults
  {
    protected JobResults()
    {
    }
  }
}
