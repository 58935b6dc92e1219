/*
 * Standalone window that hosts one navigation item view, with its behaviour supplied through a
 * SingleViewInfo. Init must come before the form is shown: it restores the saved geometry and
 * hooks Shown and FormClosing. On Shown, the view is fetched through GetItemViewFunc and shown
 * inside this form. On closing, the geometry is stored, ViewClosingFunc decides whether to cancel,
 * and the settings go to SaveFormSettingsFunc.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraBars;
using Nortavex.BW2Client.Extensions;
using Nortavex;
using Nortavex.ObjectModel;
using OblaTec.BW2Browser;
using Nortavex.Controls.Explorer.DesktopItemView;
using Nortavex.DocumentServer;
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.Explorer.SingleView
{
    public class SingleForm : XtraForm, ISingleView, IFormHost
    {
        private SingleViewUserSettings singleViewUserSettings;
        private SingleViewInfo singleFormInfo;
        private IInteractiveContext interactiveContext;

        public SingleForm() : base()
        {
            interactiveContext = ContainerFactory.GetItem<IInteractiveContext>();
        }

        public Form GetHostForm()
        {
            return this;
        }

        public Form GetHostFormWithSettings()
        {
            throw new NotImplementedException();
        }

        public void Init(SingleViewInfo info)
        {
            if (info == null)
            {
                // A null info leaves the form uninitialised: no settings are applied, and no Shown
                // or FormClosing handlers are attached.
                return;
            }

            singleFormInfo = info;
            // Settings are applied here rather than in Shown because StartPosition and Location
            // only take effect before the form is first shown.
            LoadAndApplySettings();
            this.FormClosing += SingleForm_FormClosing;
            this.Shown += SingleForm_Shown;

            IconOptions.Icon = singleFormInfo.FormIcon;
            this.Text = singleFormInfo.FormCaption;
        }

        private async void SingleForm_Shown(object sender, EventArgs e)
        {
            await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
            {
                var view = await singleFormInfo.GetItemViewFunc(i);
                view.Show(this);
            });
        }

        private void LoadAndApplySettings()
        {
            interactiveContext.ExecuteAsInteractive(i =>
            {
                singleViewUserSettings = singleFormInfo.LoadFormSettingsFunc(i);
                if (singleViewUserSettings != null)
                {
                    // An empty saved size counts as no saved settings, so the method falls through
                    // to the defaults below.
                    if (singleViewUserSettings.FormSize != default(Size))
                    {
                        this.Size = singleViewUserSettings.FormSize;
                        this.StartPosition = FormStartPosition.Manual;
                        this.Location = singleViewUserSettings.Position;
                        // The state is parsed from its saved name. "Maximized" restores a
                        // maximized window, while a null or unrecognised name gives Normal.
                        this.WindowState = Enum.TryParse(singleViewUserSettings.FormStateName, out FormWindowState state) ? state : FormWindowState.Normal;
                        return;
                    }
                }

                // Defaults used when nothing was saved: 800×600, centred on the parent, in the
                // normal state.
                this.Size = new Size(800, 600);
                this.StartPosition = FormStartPosition.CenterParent;
                this.WindowState = FormWindowState.Normal;
            });
        }

        /// <summary>
        /// async void: e.Cancel is set before awaiting the save, since WinForms only honors Cancel if
        /// it is set before the first real await returns control.
        /// </summary>
        private async void SingleForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (singleViewUserSettings == null)
            {
                // A fresh settings object is created when none was loaded, so the save below
                // always receives a non-null value.
                singleViewUserSettings = new SingleViewUserSettings();
            }

            // Фиксации последнего размера; a minimized window keeps the values saved before.
            if (this.WindowState != FormWindowState.Minimized)
            {
                singleViewUserSettings.Position = this.Location;
                singleViewUserSettings.FormSize = this.Size;
                singleViewUserSettings.FormStateName = this.WindowState.ToString();
            }

            bool cancel = false;
            // A true result from ViewClosingFunc keeps the form open.
            interactiveContext.ExecuteAsInteractive(i => { cancel = singleFormInfo.ViewClosingFunc(i); });
            e.Cancel = cancel;

            await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
            {
                // Saving is optional: with no SaveFormSettingsFunc nothing is awaited. The save
                // runs whether or not the close was cancelled.
                var saveTask = singleFormInfo.SaveFormSettingsFunc?.Invoke(i, singleViewUserSettings);
                if (saveTask != null)
                {
                    await saveTask;
                }
            });
        }
    }
}
