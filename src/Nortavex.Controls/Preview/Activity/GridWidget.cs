/*
 * Fills a user control with the grid built by the widget controller passed to Init, without the
 * docked preview panel of the activities widget. Init must run before ChangeFocusedItem, which
 * forwards straight to that controller. When the window handle is destroyed, the control hands a
 * user settings string to the controller.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraBars.Docking;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Utils;

namespace Nortavex.Controls.Preview.Activity
{
	internal class GridWidget : UserControl, IGridWidget, IViewControl<object>, IGridContainerHost
	{
        private readonly IInteractiveContext interactiveContext;
        private readonly IResourceManager resourceManager;
        private readonly ISkin skin;
        private IGridView gridView;
        private IWidgetController controller;

        /// <summary>
        /// The services are taken from the container factory so they are ready before Init uses
        /// them.
        /// </summary>
        public GridWidget()
        {
            interactiveContext = ContainerFactory.GetItem<IInteractiveContext>();
            resourceManager = ContainerFactory.GetItem<IResourceManager>();
            skin = ContainerFactory.GetItem<ISkin>();
		}

        public Control Control
        {
            get { return this; }
        }

        public object Model { get; set; }

        public async Task ChangeFocusedItem(IInteractive interactive, object item)
        {
            await controller.ChangeFocusedItem(interactive, item);
        }
        /// <summary>
        /// Registers the control with the interactive context before the grid is built, and sets
        /// the back colour that InitGridView passes to the controller.
        /// </summary>
        public void Init(Color backColor, IWidgetController controller)
        {
            interactiveContext.SetComponent(this);
            this.controller = controller;
            BackColor = backColor;
            InitGridView();
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }
        private void InitGridView()
        {
            interactiveContext.ExecuteAsInteractive(i =>
            {
                // The grid is docked to fill the control and parented to it, which makes it the
                // only child this code adds.
                gridView = controller.GetGridView(BackColor);
                var gridControl = gridView.Control;
                gridControl.Dock = DockStyle.Fill;
                gridControl.Parent = this;
            });
        } 
        protected override void OnHandleDestroyed(EventArgs e)
        {
            SaveUserSettings();
            base.OnHandleDestroyed(e);
        }
        public void SaveUserSettings()
        {
            var result = string.Empty;
            using (var stream = new MemoryStream())
            {
                result = Encoding.UTF8.GetString(stream.ToArray());
            }
            controller.SaveUserSettings(result);
        }

        private void LoadUserSettings()
        {
            string userSettings = controller.GetUserSettings();
            if (userSettings.IsEmpty())
            {
                return;
            }
        }
    }
}
