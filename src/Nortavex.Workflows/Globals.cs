namespace Nortavex.Workflows
{
    /// <summary>
    /// Registry entries the workflow engine reads.
    /// </summary>
    internal static class Globals
    {
        /// <summary>
        /// Seconds after which an instance still marked Running counts as stalled and may be run
        /// again; the workflow job reads the same entry for the same purpose.
        /// </summary>
        public const string RegKey_WorkflowIntanceRejectDelayTime = "8a695d9b-35ec-4edd-97da-dd729adfa03d";
    }
}
