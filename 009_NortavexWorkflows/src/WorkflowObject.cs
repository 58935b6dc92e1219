using OblaTec.BW2Browser.Actions;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Common;
using OblaTec.BW2Browser.Queues;
using OblaTec.BW2Browser.WorkFlows;
using OblaTec.Common;

namespace Nortavex.Workflows
{
	public interface ISynchronizableObject
	{
		bool IsCloseLocked { get; set; }
	}

	/// <summary>
	/// Byte-backed; members take implicit values 0 to 4, so reordering changes stored numbers.
	/// </summary>
	public enum WorkflowStatus : byte
	{
		Running,
		Idle,
		Finished,
		Faulted,
		Canceled
	}
}
