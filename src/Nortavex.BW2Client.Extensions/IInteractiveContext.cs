/*
 * Contract for host UI services: sound playback, hiding the menu, closing the main form and
 * opening hyperlinks. It also runs actions, synchronous or asynchronous, against the current
 * interactive object, either as plain IInteractive or typed as a given IInteractive type.
 */
using OblaTec.BW2Browser;
using System;
using System.Threading.Tasks;

namespace Nortavex.BW2Client.Extensions
{
    public interface IInteractiveContext
    {
        void PlaySoundFile(string soundFileName);

        void SetComponent(object component);

        void HideMenu();

        void CloseMainForm();

        Task ExecuteAsInteractiveAsync<TInteractive>(Func<TInteractive, Task> action) where TInteractive : IInteractive;

        Task ExecuteAsInteractiveAsync(Func<IInteractive, Task> action);

        void ExecuteAsInteractive<TInteractive>(Action<TInteractive> action) where TInteractive : IInteractive;

        void ExecuteAsInteractive(Action<IInteractive> action);

        void OpenHyperlink(string uri);

        void Dispose();
    }
}
