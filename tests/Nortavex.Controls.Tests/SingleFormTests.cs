/*
 * Checks that closing a SingleForm while its settings save is still pending leaves the form open
 * and undisposed. The test registers a stub interactive context and gives the form a save task
 * that the test alone completes. It also gives a view task that never completes and a
 * ViewClosingFunc that returns true. It then releases the save and disposes the form itself.
 */
using System;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.SingleView;
using OblaTec.BW2Browser;
using Xunit;

namespace Nortavex.Controls.Tests
{
	public class SingleFormTests
	{
		[Fact]
		public void Form_stays_open_when_the_view_refuses_to_close_while_the_settings_are_saved()
		{
			// The stub context runs each action it is given at once with a default or null
			// interactive, and its other members do nothing.
			ContainerFactory.Register<IInteractiveContext>(c => new RunningContext());
			// The save task stays incomplete until the test sets its result, so it is still
			// running when Close is called.
			var pendingSave = new TaskCompletionSource<bool>();
			var form = new SingleForm();
			// The item view task never completes, so no view is ever loaded into the form.
			form.Init(new SingleViewInfo
			{
				LoadFormSettingsFunc = i => null,
				SaveFormSettingsFunc = (i, s) => pendingSave.Task,
				GetItemViewFunc = i => new TaskCompletionSource<INavigationItemView>().Task,
				ViewClosingFunc = i => true
			});
			form.Show();

			form.Close();

			Assert.False(form.IsDisposed);
			Assert.True(form.Visible);
			// Completes the save before Dispose, so any continuation waiting on it can finish.
			pendingSave.SetResult(true);
			form.Dispose();
		}

		private sealed class RunningContext : IInteractiveContext
		{
			public void PlaySoundFile(string soundFileName)
			{
			}

			public void SetComponent(object component)
			{
			}

			public void HideMenu()
			{
			}

			public void CloseMainForm()
			{
			}

			public Task ExecuteAsInteractiveAsync<TInteractive>(Func<TInteractive, Task> action) where TInteractive : IInteractive => action(default(TInteractive));

			public Task ExecuteAsInteractiveAsync(Func<IInteractive, Task> action) => action(null);

			public void ExecuteAsInteractive<TInteractive>(Action<TInteractive> action) where TInteractive : IInteractive => action(default(TInteractive));

			public void ExecuteAsInteractive(Action<IInteractive> action) => action(null);

			public void OpenHyperlink(string uri)
			{
			}

			public void Dispose()
			{
			}
		}
	}
}
