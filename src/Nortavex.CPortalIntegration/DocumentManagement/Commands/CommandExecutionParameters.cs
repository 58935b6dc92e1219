/*
 * Carries the cancellation token and optional progress and long-running-action callbacks that
 * callers hand to a command's Execute.
 */
using System;
using System.Threading;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CommandExecutionParameters
	{
		public CancellationToken CancellationToken { get; set; }
		public Action<ProgressEventArgs> OnProgressChanged { get; set; }
		public Action OnLongTermActionStarted { get; set; }
		public Action OnLongTermActionFinished { get; set; }
	}
}
