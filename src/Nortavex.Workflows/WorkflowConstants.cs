namespace Nortavex.Workflows
{
    /// <summary>
    /// Numbers stored in the workflow tables.
    /// </summary>
    public static class WorkflowConstants
    {
        /// <summary>
        /// WorkflowDefinitionVersion_WorkflowType; WorkflowCreator reads 1 as a state machine.
        /// </summary>
        public enum WorkflowTypeEnum
        {
            Sequence = 0,
            StateMachine = 1
        }

        /// <summary>
        /// WorkflowInstance_Status as the job engine queries it; the same numbers as WorkflowStatus.
        /// </summary>
        public enum WorkflowInstanceStatusEnum : byte
        {
            Active = WorkflowStatus.Running,
            Idle = WorkflowStatus.Idle
        }
    }
}
