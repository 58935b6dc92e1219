/*
 * Builds a map view that shows a set of accounts. Init stores the business item whose portal
 * supplies data, translations, icons and the interactive context. GetMap then loads the model
 * items asynchronously, adds layout, a click action and context actions, and initializes the
 * injected view with the model. Init must be called before GetMap, because building the model
 * dereferences item.Portal.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Skin;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Controls.Map;

namespace Nortavex.Business.Map
{
    internal class OsmMapController : IOsmMapController
    {
        private readonly IOsmMapView map;
        private BusinessItem item;

        public OsmMapController(IOsmMapView map)
        {
            this.map = map;
        }

        public void Init(BusinessItem item)
        {
            this.item = item;
        }

        public async Task<IOsmMapView> GetMap(IEnumerable<long> accountIds, System.Action<long> action, IEnumerable<OsmMapContextAction> contextActions)
        {
            var model = await GetModel(accountIds, action, contextActions);
            map.Init(model);
            return map;
        }

        private async Task<OsmMapModel> GetModel(IEnumerable<long> accountIds, System.Action<long> action, IEnumerable<OsmMapContextAction> contextActions)
        {
            var loader = new OsmMapModelItemLoader(item.Portal);
            var items = await loader.LoadItemsAsync(accountIds);

            var model = new OsmMapModel
            {
                Items = items,
                AdapterProvider = new OsmMapModelItemAdapterProvider()
            };

            model.Layout = new OsmMapModelLayout
            {
                Title = item.Portal.Translation.GetTranslationText("GoogleMaps"),
                ViewIcon = item.Portal.Images.GetIcon("GenMap"),
                BackColor = GetBackColor(),
                ToolTipPattern = "<b>{Caption}</b> \r\n{Description}",
                ZoomToFitPaddingFactor = 0.4
            };

            // A click on a map item runs the caller's action with that item's id, executed through
            // the business item's ExecuteAsInteractive.
            model.Action = modelItem =>
            {
                item.ExecuteAsInteractive<IInteractive>(i => ExecuteAction(modelItem, action), null);
            };

            model.ContextActions = contextActions;

            return model;
        }

        private Color GetBackColor()
        {
            return Nortavex.ContainerFactory.GetItem<ISkin>(null).FormSkin.BackColor;
        }

        private void ExecuteAction(OsmMapModelItem modelItem, System.Action<long> action)
        {
            // With no action or no clicked item, the click does nothing.
            if (action == null || modelItem == null)
                return;

            action(modelItem.Id);
        }
    }
}
