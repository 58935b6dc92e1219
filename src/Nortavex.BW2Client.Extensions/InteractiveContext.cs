/*
 * Wraps one business item, created from a fixed item identifier, and uses it for interactive work:
 * running actions as an IInteractive, playing sounds, hiding the menu, closing the main form and
 * opening links. The object passed to SetComponent goes to every later ExecuteAsInteractive call,
 * so set it before running actions that depend on it. Dispose closes the wrapped item.
 */
using System;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions
{
    internal class InteractiveContext : IInteractiveContext
    {
        private readonly BusinessItem businessItem;
        private readonly IApplicationContext applicationContext;
        private object component;

        public InteractiveContext(Portal portal, IApplicationContext applicationContext)
        {
            this.applicationContext = applicationContext;
            this.businessItem = portal.CreateItem("32fe57cc-0674-46c2-bd90-b106723e7b21", false);
        }

        public void Dispose()
        {
            businessItem?.Close();
        }
        

        public void ExecuteAsInteractive<TInteractive>(Action<TInteractive> action) where TInteractive : IInteractive
        {
            // Delegates to ExecuteAsInteractive on the business item and passes the current
            // component.
            this.businessItem.ExecuteAsInteractive(action, this.component);
        }

        public void ExecuteAsInteractive(Action<IInteractive> action)
        {
            ExecuteAsInteractive<IInteractive>(action);
        }

        public Task ExecuteAsInteractiveAsync<TInteractive>(Func<TInteractive, Task> action) where TInteractive : IInteractive
        {
            return this.businessItem.ExecuteAsInteractiveAsync(action, this.component);
        }

        public Task ExecuteAsInteractiveAsync(Func<IInteractive, Task> action)
        {
            return ExecuteAsInteractiveAsync<IInteractive>(action);
        }

        /// <summary>
        /// Any failure while playing the sound is swallowed, so a missing or unplayable file never
        /// reaches the caller.
        /// </summary>
        public void PlaySoundFile(string soundFileName)
        {
            try
            {
                businessItem.Application.PlaySoundFile(soundFileName);
            }
            catch
            {
                // ignored
            }
        }

        public void HideMenu()
        {
            businessItem?.Application?.HideMenu();
        }

        public void SetComponent(object component)
        {
            this.component = component;
        }

        /// <summary>
        /// Returns without action for a form that is disposed, being disposed or has no window
        /// handle, because Invoke needs a live handle. A call from another thread has the close
        /// marshalled with a blocking Invoke.
        /// </summary>
        public void CloseMainForm()
        {
            var mainForm = this.applicationContext.MainForm;

            if (mainForm == null)
            {
                return;
            }

            if (mainForm.IsDisposed || mainForm.Disposing || !mainForm.IsHandleCreated)
            {
                return;
            }

            if (!mainForm.InvokeRequired)
            {
                mainForm.Close();
                return;
            }

            mainForm.Invoke(new Action(() =>
            {
                mainForm.Close();
            }));
        }

        public void OpenHyperlink(string uri)
        {
            // Runs inside an interactive action. Empty URIs are ignored, primeref: URIs open a
            // business item, and any other URI goes to Process.Start, so a web address opens in
            // its registered handler.
            ExecuteAsInteractive(i =>
            {
                if (uri.IsEmpty())
                {
                    return;
                }

                if(uri.StartsWith("primeref:"))
                {
                    OpenBusinessItemLink(uri);
                    return;
                }

                System.Diagnostics.Process.Start(uri);
            });
        }

        /// <summary>
        /// Ignores URIs that BusinessItemLink does not recognize. After the default action runs,
        /// the opened item is closed only if it is not visible, so an item the action showed stays
        /// open; this check also runs when the action throws.
        /// </summary>
        private void OpenBusinessItemLink(string uri)
        {
            if(!BusinessItemLink.IsBusinessItemLinkUri(uri))
            {
                return;
            }

            var link = BusinessItemLink.Parse(uri);
            var item = businessItem.OpenItem(link.Id);

            try
            {
                item.InvokeDefaultAction();
            }
            finally
            {
                if(!item.Visible)
                {
                    item.Close();
                }
            }
        }
    }
}
