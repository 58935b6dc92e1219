/*
 * Runs a caller's action on a thread-pool task, inside an interactive scope of a business item,
 * while a portal progress dialog is shown, and lets the action report progress back to that
 * dialog. Execute and ExecuteAsync first build the progress item from the settings and then show
 * it. The show callback stores the form and starts the work. Every progress setter goes through
 * SafeInvokeAction, which marshals the update onto the form's thread, or cancels the shared token
 * when the form is gone or the user has cancelled. On success the dialog is marked done. On
 * failure it is closed and the exception is rethrown, with unexpected ones wrapped in
 * BW2Exception.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.SystemSolution;
using OblaTec.BW2Global;
using Nortavex.Diagnostics.Extensions;
using Action = System.Action;

namespace Nortavex.BW2Client.Extensions
{
	internal class BackgroundProcess : IBackgroundProcess
	{
		private readonly BackgroundProcessSettings info;
		private readonly BusinessItem item;
		private readonly CancellationTokenSource cancellationTokenSource = new CancellationTokenSource();
		private ProgressItem progressItem;
		private static readonly TraceSource ts = new TraceSource("LegacyTraceSource");
		/// <summary>
		/// Assigned only when the dialog calls its show callback. Until then it is null, so any
		/// progress call cancels the token instead of updating the dialog.
		/// </summary>
		private System.Windows.Forms.Form form;

		public BackgroundProcess(BackgroundProcessSettings info, BusinessItem item)
		{
			this.info = info;
			this.item = item;
		}

		public CancellationToken CancellationToken
		{
			get
			{
				return cancellationTokenSource.Token;
			}
		}

		public void OnProgressChanged(ProgressEventArgs args)
		{
			SafeInvokeAction(
				() =>
				{
					// Percent is scaled by 100 before display, so a Percent of 0.25 shows as 25.
					progressItem.ProgressPercent = args.Percent * 100;
					// For example, Current 3 and UpperBound 10 show as "3/10".
					progressItem.ProgressText = $"{args.Current}/{args.UpperBound}";
					
					if (args.LocalizableMessage != null)
					{
						progressItem.Line1 = LocalizableMessageTranslator.Translate(args.LocalizableMessage);
					}

					// A cancel pressed in the dialog is passed on to the token here, after the
					// update has been applied.
					if (progressItem.Cancelled)
					{
						cancellationTokenSource.Cancel();
					}
				});
		}


		public void SetProgressText(string text)
		{
			SafeInvokeAction(
				() =>
				{
					progressItem.ProgressText = text;
				});
		}

		public void SetProgressPercent(double value)
		{
			SafeInvokeAction(
				() =>
				{
					progressItem.ProgressPercent = value;
				});
		}

		public void SetStatusInfo(string info)
		{
			SafeInvokeAction(
				() =>
				{
					// The numbering is shifted: status info goes to Line1, SetInfoLine1 writes
					// Line2 and SetInfoLine2 writes Line3.
					progressItem.Line1 = LocalizableMessageTranslator.Translate(new LocalizableMessage(null, info));
				});
		}

		public void SetInfoLine1(string info)
		{
			SafeInvokeAction(
				() =>
				{
					progressItem.Line2 = LocalizableMessageTranslator.Translate(new LocalizableMessage(null, info));
				});
		}

		public void SetInfoLine2(string info)
		{
			SafeInvokeAction(
				() =>
				{
					progressItem.Line3 = LocalizableMessageTranslator.Translate(new LocalizableMessage(null, info));
				});
		}

		public void SetTitle(string title)
		{
			SafeInvokeAction(
				() =>
				{
					progressItem.Title = progressItem.GetCaptionByKey(title);
				});
		}

		public void SetFailed()
		{
			SafeInvokeAction(
				() =>
				{
					progressItem.ProgressColor = System.Drawing.Color.DarkRed;
				});
		}

		public bool Execute<TInteractive>(Action<IBackgroundProcess, TInteractive> action) where TInteractive : IInteractive
		{
			InitProgressItem();

			progressItem.ShowDialog(
				async f =>
				{
					await ExecuteOnForm(action, f);
				});

			// The result is the dialog's cancelled flag, read after ShowDialog returns, so true
			// means the user cancelled, not that the work succeeded.
			return progressItem.Cancelled;
		}

		private async Task ExecuteOnForm<TInteractive>(Action<IBackgroundProcess, TInteractive> action, object f) where TInteractive : IInteractive
		{
			form = f as System.Windows.Forms.Form;

			// The token only keeps the task from starting if it is already cancelled. A running
			// action must check CancellationToken itself to stop.
			await Task.Run(
				() =>
				{
					item.ExecuteAsInteractive(
						(TInteractive i) =>
						{
							try
							{
								action.Invoke(this, i);
								DoAfterAction();
							}
							catch (LocalizableException)
							{
								DoCatchException();
								// The two expected exception types are rethrown unchanged, keeping
								// their stack, after the dialog is closed.
								throw;
							}
							catch (BW2Exception)
							{
								DoCatchException();
								throw;
							}
							catch (Exception ex)
							{
								ts.Error1(ex, "Background process failed");
								DoCatchException();
								// Any other exception is logged and wrapped, keeping its message
								// and carrying the original as the inner exception.
								throw new BW2Exception(ex.Message, ex);
							}
						});
				}, cancellationTokenSource.Token);
		}

		public async Task<bool> ExecuteAsync<TInteractive>(Func<IBackgroundProcess, TInteractive, Task> action, bool progressItemAsDialog) where TInteractive : IInteractive
		{
			InitProgressItem();

			if (progressItemAsDialog)
			{
				progressItem.ShowDialog(
					async f =>
					{
						await ExecuteOnFormAsync(action, f);
					});
			}
			else
			{
				progressItem.Show(
					async f =>
					{
						await ExecuteOnFormAsync(action, f);
					});
			}

			// The flag is read as soon as Show or ShowDialog returns and is wrapped in an already
			// completed task.
			return await Task.FromResult(progressItem.Cancelled);
		}

		private async Task ExecuteOnFormAsync<TInteractive>(Func<IBackgroundProcess, TInteractive, Task> action, object f) where TInteractive : IInteractive
		{
			form = f as System.Windows.Forms.Form;

			var task = Task.Run(
				async () =>
				{
					await item.ExecuteAsInteractiveAsync(
						async (TInteractive i) =>
						{
							try
							{
								await action.Invoke(this, i);
								DoAfterAction();
							}
							catch (LocalizableException)
							{
								DoCatchException();
								throw;
							}
							catch (BW2Exception)
							{
								DoCatchException();
								throw;
							}
							catch (Exception ex)
							{
								ts.Error1(ex, "Background process failed");
								DoCatchException();
								throw new BW2Exception(ex.Message, ex);
							}
						});
				}, cancellationTokenSource.Token);

			await task;
		}

		private void InitProgressItem()
		{
			progressItem = item.Portal.CreateProgressItem();
			progressItem.Title = progressItem.GetCaptionByKey(info.Title);
			// When a setting is left null, cancel is allowed, auto dispose is off and the user is
			// asked to confirm a cancel.
			progressItem.AllowCancel = info.IsAllowCancel ?? true;
			progressItem.AutoDispose = info.IsAutoDispose ?? false;
			progressItem.AskOnCancel = info.IsAskOnCancel ?? true;
			progressItem.KeepOpenOptions = info.KeepOpenOptions;
			progressItem.ProgressColor = System.Drawing.Color.Green;
			progressItem.ProgressPercent = 0;
			progressItem.Line1 = progressItem.GetCaptionByKey("Processing") + "...";

			if (!string.IsNullOrEmpty(info.IconName))
			{
				progressItem.Icon = info.IconName;
			}

			if (!string.IsNullOrEmpty(info.TitleIconName))
			{
				progressItem.TitleIcon = info.TitleIconName;
			}
		}

		private void DoAfterAction()
		{
			// Invoke needs a live window handle, so the call is skipped when the form is missing,
			// being disposed or has no handle yet.
			if (form == null || form.Disposing || form.IsDisposed || !form.IsHandleCreated)
			{
				return;
			}

			form.Invoke(
				new Action(
					() =>
					{
						form.BringToFront();
						progressItem.Done();
					}));
		}

		private void DoCatchException()
		{
			if (form == null || form.Disposing || form.IsDisposed || !form.IsHandleCreated)
			{
				return;
			}
			
			form.Invoke(
				new Action(
					() =>
					{
						progressItem.Close();
					}));
		}

		private void SafeInvokeAction(Action action)
		{
			if (form == null || form.Disposing || form.IsDisposed || !form.IsHandleCreated)
			{
				// Cancelling here gives the running action a way to notice that its dialog can no
				// longer be reached.
				cancellationTokenSource.Cancel();
				return;
			}

			var cancelled = false;

			// The cancelled flag is read on the form's thread first; the update is sent only when
			// no cancel has been requested.
			form.Invoke(
				new Action(
					() =>
					{
						cancelled = progressItem.Cancelled;
					}));

			if (cancelled)
			{
				cancellationTokenSource.Cancel();
				return;
			}

			form.Invoke(action);
		}
	}
}
