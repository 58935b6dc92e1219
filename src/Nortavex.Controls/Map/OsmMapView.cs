/*
 * Form that shows the model's items as pushpins over OpenStreetMap tiles. Init stores the model
 * and builds the tile layer, the pins layer from the model's adapter provider, the tooltips and a
 * right-click menu from the context actions. Left-clicking a pin runs the model's action;
 * right-clicking selects the pin and opens the menu, whose handler reads the selection back
 * through GetItem. Once pin data loads, the map zooms to fit and installs
 * CustomDistanceBasedClusterer.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraMap;
using DevExpress.Utils;
using DevExpress.XtraBars;
using DevExpress.XtraLayout;
using Nortavex.Controls.Helpers;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Controls.Map
{
    internal class OsmMapView : XtraForm, IOsmMapView
    {
        private readonly MapControl map;
        private readonly VectorItemsLayer pinsLayer;
        private readonly BarManager contextMenuBarManager;
        private readonly PopupMenu contextMenu;
        internal static TraceSource ts = new TraceSource("Connectivity.Osm");
        public OsmMapView() : base()
        {
            // Only created here; layers, handlers and layout are attached in GetLayoutItem once
            // Init supplies the model.
            map = new MapControl() { EnableAnimation = false, Dock = DockStyle.Fill, ZoomLevel = 100 };
            pinsLayer = new VectorItemsLayer();
            contextMenuBarManager = new BarManager();
            contextMenu = new PopupMenu { Manager = contextMenuBarManager };
        }

        protected OsmMapModel Model { get; private set; }

        /// <summary>
        /// Clone gives the form its own icon; the result is null when the layout has no ViewIcon.
        /// </summary>
        protected Icon GetFormIcon() => (Icon)Model.Layout.ViewIcon?.Clone();

        protected Size GetFormSize() => new Size(1000, 660);

        /// <summary>
        /// Resolves the pin selected by a right click in MapItemClick; returns null when nothing,
        /// or something other than a pushpin, is selected.
        /// </summary>
        protected OsmMapModelItem GetItem() => GetOsmMapModelItemFromPushPin(pinsLayer.SelectedItem as MapPushpin);

        protected BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
        {
            var imageLayer = new ImageLayer();
            map.Layers.Add(imageLayer);

            var provider = new DevExpress.XtraMap.OpenStreetMapDataProvider();
            // Every tile request carries the user agent and referer set in OnProviderWebRequest.
            provider.WebRequest += OnProviderWebRequest;
            provider.TileUriTemplate = "https://{0}.tile.openstreetmap.org/{1}/{2}/{3}.png";
            imageLayer.DataProvider = provider;
            provider.Subdomains = new string[] { "a", "b", "c" };

            imageLayer.Error += new MapErrorEventHandler(OnMapEventError);

            // The adapter's Id attribute is what GetOsmMapModelItemFromPushPin reads back.
            pinsLayer.Data = Model.AdapterProvider.GetAdapter(Model.Items);
            pinsLayer.ToolTipPattern = Model.Layout.ToolTipPattern;
            pinsLayer.DataLoaded += OnDataLoadedEventHandler;
            map.Layers.Add(pinsLayer);

            map.MapItemClick += MapItemClick;
            map.ToolTipController = new ToolTipController() { InitialDelay = 0, AllowHtmlText = true };
            map.ToolTipController.BeforeShow += OnToolTipControllerBeforeShowEventHandler;
            map.MouseClick += OnMapClick;

            var layoutItem = layoutControl.AddItem(string.Empty, map);
            layoutItem.TextVisible = false;
            return layoutItem;
        }

        private void OnProviderWebRequest(object sender, MapWebRequestEventArgs e)
        {
            e.UserAgent = "Nortavex Prime";
            e.Referer = "https://nortavex.example/";
        }

        private void OnMapEventError(object sender, MapErrorEventArgs e)
        {
            ts.Error1(e.Exception, "Error during OSM map loading");
        }

        private void OnDataLoadedEventHandler(object sender, DataLoadedEventArgs e)
        {
            if (pinsLayer.Data.IsReady)
            {
                map.ZoomToFit(pinsLayer.Data.Items, Model.Layout.ZoomToFitPaddingFactor);
                // The clusterer is installed after fitting. Because it shows pins unclustered only
                // at the maximum zoom, a fit landing at a maximum of 20 is pulled down to 19
                // below.
                pinsLayer.Data.Clusterer = new CustomDistanceBasedClusterer(map.MaxZoomLevel);
                if (Math.Abs(map.ZoomLevel - map.MaxZoomLevel) < 0.01)
                    map.Zoom(map.MaxZoomLevel * 0.95);    // make sure zoom-to-fit result is below max zoom level to trigger custom clustering
            }
        }

        private void OnToolTipControllerBeforeShowEventHandler(object sender, ToolTipControllerShowEventArgs e)
        {
            // Hides a tooltip whose text is exactly the unexpanded pattern and shows all others.
            e.Show = e.ToolTip != Model.Layout.ToolTipPattern;
        }

        private void MapItemClick(object sender, MapItemClickEventArgs e)
        {
            try
            {
                var item = GetOsmMapModelItemFromPushPin(e.Item as MapPushpin);
                if (item == null)
                    return;

                // Model.Action comes from the inherited model and receives the clicked item.
                if (e.MouseArgs.Button == MouseButtons.Left)
                {
                    Model.Action.Invoke(item);
                }
                else if (e.MouseArgs.Button == MouseButtons.Right)
                {
                    // Selecting first lets ContextMenu_ItemClick find this pin through GetItem.
                    pinsLayer.SelectedItem = e.Item;
                    contextMenu.ShowPopup(map.PointToScreen(e.MouseArgs.Location));
                }
            }
            catch (Exception ex)
            {
                ts.Error1(ex, "Failed to execute action for OSM map pushpin");
                throw;
            }
        }

        private OsmMapModelItem GetOsmMapModelItemFromPushPin(MapPushpin pin)
        {
            if (pin == null)
                return null;
            // Pins without an Id attribute yield null, so clicks on them are ignored.
            if (pin.Attributes["Id"] == null)
                return null;
            var id = Convert.ToInt64(pin.Attributes["Id"].Value);
            // Single throws unless exactly one item has this Id, so Ids in Model.Items must be
            // unique.
            return Model.Items.Where(x => x.Id == id).Single();
        }

        public void Init(OsmMapModel model)
        {
            // Init must run before the form is shown, since the controls and handlers read Model.
            Model = model ?? throw new ArgumentNullException(nameof(model));

            InitControls();
        }

        private void InitControls()
        {
            this.BackColor = Model.Layout.BackColor;
            this.Text = Model.Layout.Title;

            var icon = GetFormIcon();
            Icon = icon;
            ShowIcon = icon != null;
            StartPosition = FormStartPosition.CenterParent;

            var size = GetFormSize();
            Width = size.Width;
            Height = size.Height;

            var layoutControl = this.AddLayoutControl();
            var layoutItem = GetLayoutItem(layoutControl);

            // ForceInitialize runs on the bar manager before InitContextMenu creates its items.
            contextMenuBarManager.ForceInitialize();
            InitContextMenu();

            // Clicking, moving, closing or deactivating the form each hide an open context menu.
            MouseClick += OnFormClick;
            Move += OnFormClick;
            Closed += OnFormClick;
            Deactivate += OnFormClick;
        }

        private void InitContextMenu()
        {
            var images = new ImageCollection();
            contextMenuBarManager.Images = images;

            foreach (var action in Model.ContextActions)
            {
                // Each icon is cloned into the shared image list, and its button uses the index
                // just added; for example, the third action gets image 2.
                images.AddImage((Image)action.Icon.Clone());
                var button = new BarButtonItem(contextMenuBarManager, action.Caption, images.Images.Count - 1);
                contextMenu.AddItem(button);
            }
            contextMenuBarManager.ItemClick += ContextMenu_ItemClick;
        }

        private void ContextMenu_ItemClick(object sender, ItemClickEventArgs e)
        {
            // Actions are matched by caption, so captions must be unique: SingleOrDefault throws
            // on duplicates, and an unknown caption does nothing.
            var action = Model.ContextActions.Where(x => x.Caption.Equals(e.Item.Caption)).SingleOrDefault();
            if (action != null)
            {
                action.Action.Invoke(GetItem());
            }
        }

        public void OnMapClick(object sender, MouseEventArgs e)
        {
            contextMenu.HidePopup();
        }

        public void OnFormClick(object sender, EventArgs e)
        {
            contextMenu.HidePopup();
        }

        void IOsmMapView.Show()
        {
            // Shows the form non-modally through the explicit interface member.
            base.Show();
        }
    }
}
