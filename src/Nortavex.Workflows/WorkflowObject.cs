/*
 * Declares a close-lock flag contract and the byte-backed workflow status values.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Workflows
{
	public interface ISynchronizableObject
	{
		bool IsCloseLocked { get; set; }
	}

	public enum WorkflowStatus : byte
	{
		Running,
		Idle,
		Finished,
		Failed,
		Cancelled
	}
}
