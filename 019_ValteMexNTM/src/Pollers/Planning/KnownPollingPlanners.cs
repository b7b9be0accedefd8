namespace ValteMex.NTM.Pollers.Planning
{
    /// <summary>
    /// Names of the polling planners a job can ask for.
    /// </summary>
    public static class KnownPollingPlanners
    {
        public const string NodePollingPlanner = "NodePollingPlanner";
        public const string InterfacePollingPlanner = "InterfacePollingPlanner";
    }
}
