/*
 * Implements the job engine's license hook; VerifyLicense performs no check and returns normally.
 */
#region

using ValteMex.JobEngine;

#endregion

namespace ValteMex.NPM.Jobs {
  public class LicenseValidator : ILicenseValidator {
    #region Public

    public void VerifyLicense() {}

    #endregion
  }
}
