/*
 * Hosts a grid and a docked preview panel inside one user control, both built by the widget
 * controller passed to Init. Init must run first: it stores the controller, fills the control with
 * the grid, and then creates a dock manager in the grid's container control, restoring its layout
 * from the controller's saved user settings. A checked menu button in the Widgets page's Panels
 * group and the panel's close event keep the panel's visibility and the button's check state in
 * step. When the window handle is destroyed, the dock layout is written back to the controller as
 * UTF-8 text.
 */
using System;
using System.Collections.Generic;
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
	internal class ActivitiesWidget : UserControl, IActivitiesWidget, IViewControl<object>, IGridContainerHost
	{
        private readonly IInteractiveContext interactiveContext;
        private readonly IResourceManager resourceManager;
        private readonly ISkin skin;
        /// <summary>
        /// Set by InitGridView and read by InitRemarksPreview, so the grid must exist before the
        /// preview is built.
        /// </summary>
        private IGridView gridView;
        private IWidgetController controller;
        /// <summary>
        /// Stays null until InitRemarksPreview finds a live container, and SaveUserSettings and
        /// LoadUserSettings return early while it is null.
        /// </summary>
        private DockManager dockManager;

        public ActivitiesWidget()
        {
            // The services are resolved here so they are ready before Init uses them.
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
        /// The grid is built before the preview because the preview's dock manager lives in the
        /// grid's container control.
        /// </summary>
        public void Init(Color backColor, IWidgetController controller)
        {
            interactiveContext.SetComponent(this);
            this.controller = controller;
            BackColor = backColor;
            InitGridView();
            InitRemarksPreview();
        }

        protected override void Dispose(bool disposing)
        {
            // The base is disposed first, and the dock manager is released only on explicit
            // disposal, not on the finalizer path.
            base.Dispose(disposing);
            if (disposing == false)
            {
                return;
            }
            dockManager?.Dispose();
        }
        private void InitGridView()
        {
            interactiveContext.ExecuteAsInteractive(i =>
            {
                gridView = controller.GetGridView(BackColor);
                var gridControl = gridView.Control;
                gridControl.Dock = DockStyle.Fill;
                gridControl.Parent = this;
            });
        } 
        private void InitRemarksPreview()
		{
            interactiveContext.ExecuteAsInteractive(i =>
			{	
                var previewControl = controller.GetPreviewControl(BackColor);
                ContainerControl container = gridView.GetContainerControl(this);
				// Without a live container, no dock manager is created, so the preview is never
				// attached and no menu action is added.
				if (container == null || container.IsDisposed == true)
				{
					return;
                }

                dockManager = new DockManager(container);
				dockManager.DockingOptions.ShowCaptionImage = true;

                // Restoring the saved layout first lets a previously saved preview panel be
                // recreated and reused below instead of a second panel being added.
                LoadUserSettings();

                // For example, a restored layout with one panel yields Panels[0], while with no
                // saved settings Count is 0 and a new panel is docked on the right.
                var previewPanel = dockManager.Count > 0 ? dockManager.Panels[0] : dockManager.AddPanel(DockingStyle.Right);
                var firstContainer = previewPanel.Controls.OfType<ControlContainer>().FirstOrDefault();
                if (firstContainer != null)
                {
	                // A fresh GUID gives the panel's container a unique name, which is copied to
	                // its designer site when one is present.
	                firstContainer.Name = Guid.NewGuid().ToString();
	                if (firstContainer.Site != null)
	                {
		                firstContainer.Site.Name = firstContainer.Name;
	                }
                }

                previewPanel.Options.AllowDockFill = false;
                previewPanel.Options.AllowFloating = false;
                previewPanel.Text = resourceManager.GetLocalizableText("Preview");

                previewPanel.Image = resourceManager.GetPicture("PrintPreview", new Size(16, 16));
                previewPanel.Appearance.BorderColor = skin.ControlSkin.BaseColor;
                previewControl.Dock = DockStyle.Fill;
                previewControl.Parent = previewPanel;

                // The button starts checked unless the panel is hidden, for example after a
                // restored layout in which the panel was closed.
                var checkedButton = new MenuActionsCheckedButtonInfo
                {
                    URI = "Widgets\\Panels\\Preview",
                    Text = previewPanel.Text,
                    Image = previewPanel.Image,
                    Checked = previewPanel.Visibility != DockVisibility.Hidden,
                    Action = async (interactive, k, c) =>
                    {
                        // Each branch returns early when the panel is already in the requested
                        // state, so only a real change writes to Visibility.
                        if (c == true)
                        {
                            if (previewPanel.Visibility != DockVisibility.Hidden)
                            {
                                return;
                            }
                            previewPanel.Visibility = DockVisibility.Visible;
                        }
                        else
                        {
                            if (previewPanel.Visibility == DockVisibility.Hidden)
                            {
                                return;
                            }
                            previewPanel.Visibility = DockVisibility.Hidden;
                        }

                        await Task.CompletedTask;
                    }
                };

				gridView.AddMenuActions(new MenuActionsPageInfo 
				{ 
					URI = "Widgets",
					Text = resourceManager.GetLocalizableText("Widgets"),
					Groups = new Dictionary<string, MenuActionsGroupInfo>()
					{
						{ 
							"Panels", 
							new MenuActionsGroupInfo 
							{
								URI = "Widgets\\Panels",
								AllowMinimize = true,
								AllowReduce = true,
								Text = resourceManager.GetLocalizableText("Panels"),
                                Links = new Dictionary<string, IMenuActionsItemLink>
                                {
                                    { "Preview", checkedButton }
                                }
							}
						},
					},

				});

                // When the panel is closed with its own close button, the menu button is unchecked
                // so the two stay consistent.
                previewPanel.ClosedPanel += (s, e) =>
                {
                    checkedButton.SetChecked(false);
                };
            });
		}
        protected override void OnHandleDestroyed(EventArgs e)
        {
            // The layout is saved each time the handle is destroyed, which in WinForms can happen
            // more than once if the handle is recreated.
            SaveUserSettings();
            base.OnHandleDestroyed(e);
        }
        public void SaveUserSettings()
        {
            if (dockManager == null)
            {
                return;
            }

            var result = string.Empty;
            using (var stream = new MemoryStream())
            {
                dockManager.SaveLayoutToStream(stream);
                // The serialized layout is kept as a UTF-8 string so the controller stores plain
                // text.
                result = Encoding.UTF8.GetString(stream.ToArray());
            }
            controller.SaveUserSettings(result);
        }

        private void LoadUserSettings()
        {
            if (dockManager == null)
            {
                return;
            }

            string userSettings = controller.GetUserSettings();
            // Empty settings leave the default layout in place, while non-empty text is turned
            // back into UTF-8 bytes for RestoreLayoutFromStream.
            if (userSettings.IsEmpty())
            {
                return;
            }
            using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(userSettings)))
            {
                dockManager.RestoreLayoutFromStream(stream);
            }
        }
    }
}
