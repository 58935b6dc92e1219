/*
 * Entry points that wrap a business item and its settings in a new BackgroundProcess for each call
 * and run an action under it. The non-generic overloads use IInteractive and drop the interactive
 * argument. Each returns the process's cancelled flag.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Threading.Tasks;

namespace Nortavex.BW2Client.Extensions
{
	public static class BusinessItemExtensions
	{
		public static bool ExecuteAsBackgroundProcess(
			this BusinessItem source, BackgroundProcessSettings info, Action<IBackgroundProcess> action)
		{
			return source.ExecuteAsBackgroundProcess<IInteractive>(
				info, (p, i) =>
				{
					action.Invoke(p);
				});
		}

		public static async Task<bool> ExecuteAsBackgroundProcessAsync(
			this BusinessItem source, BackgroundProcessSettings info, Func<IBackgroundProcess, Task> action, bool progressItemAsDialog)
		{
			return await source.ExecuteAsBackgroundProcessAsync<IInteractive>(
				info, async (p, i) =>
				{
					await action.Invoke(p);
				}, progressItemAsDialog);
		}

		public static bool ExecuteAsBackgroundProcess<TInteractive>(
			this BusinessItem source, BackgroundProcessSettings info,
			Action<IBackgroundProcess, TInteractive> action) where TInteractive : IInteractive
		{
			var bgProcessExec = new BackgroundProcess(info, source);
			// True means the user cancelled the dialog, so callers must read the result as
			// cancelled, not as succeeded.
			return bgProcessExec.Execute(action);
		}

		public static async Task<bool> ExecuteAsBackgroundProcessAsync<TInteractive>(
			this BusinessItem source, BackgroundProcessSettings info,
			Func<IBackgroundProcess, TInteractive, Task> action, bool progressItemAsDialog)
				where TInteractive : IInteractive
		{
			var bgProcessExec = new BackgroundProcess(info, source);
			return await bgProcessExec.ExecuteAsync(action, progressItemAsDialog);
		}
	}
}
