using System;

namespace ValteMex.VIM.Common.Models
{
    /// <summary>
    /// The polling task a VMware job runs for; it travels with the job contexts into plug-in domains.
    /// </summary>
    [Serializable]
    public class PollingTask
    {
    }
}
