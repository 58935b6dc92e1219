/*
 * Generic driver for a preview pane. Init stores the provider and preview info and calls the
 * InitPreviewer hook. GetControl has the subclass build the view control, and Refresh loads a
 * model via GetModel and hands it to that control on its UI thread. Calls must come in that order,
 * since Refresh returns early until a control with a handle exists. Row actions from the view
 * (open, create, default) are dispatched by ExecuteAction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using Nortavex.ObjectModel;
using Nortavex.Previews.Models;
using Nortavex.Controls;
using Nortavex.Controls.Preview;
using Nortavex.BW2Client.Extensions;
using System.Data;
using System.Collections;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Utils;

namespace Nortavex.Previews.Previewer
{
    public abstract class PreviewerBase<TModel, TViewControl, TViewType> : IPreviewer<TViewType> 
        where TViewControl : IViewControl<TModel>
        where TViewType : ViewTypeBaseInfo
    {
        public TViewType ViewType
        {
            // Null when the preview's view type is not a TViewType.
            get { return Preview.ViewType as TViewType; }
        }

        public PreviewInfo Preview { get; private set; }
        protected IPreviewDataProvider DataProvider { get; private set; }
        protected TViewControl ViewControl { get; private set; }


        protected abstract TViewControl CreateViewControl(System.Drawing.Color backColor);
        protected abstract Task<TModel> GetModel();


        public virtual System.Windows.Forms.Control GetControl(System.Drawing.Color backColor)
        {
            // Each call replaces ViewControl, and Refresh and the actions use the latest one.
            ViewControl = CreateViewControl(backColor);
            ViewControl.Control.Enter += Control_Enter;
            return ViewControl.Control;
        }

        public void Init(IPreviewDataProvider dataProvider, PreviewInfo preview)
        {
            DataProvider = dataProvider;
            Preview = preview;
            InitPreviewer();
        }


        /// <summary>
        /// When the preview gains focus, any host TreeGrid still reporting focus is told to leave
        /// it; ToList takes a snapshot before looping.
        /// </summary>
        private void Control_Enter(object sender, EventArgs e)
        {
            IEnumerable<TreeGrid> treeGrids = DataProvider.Host.GetControls().OfType<TreeGrid>();
            
            if (treeGrids != null)
            {
                foreach (TreeGrid treeGrid in treeGrids.ToList())
                {
                    if (treeGrid.HasFocus())
                    {
                        treeGrid.LeaveFocus();
                    }
                }
            }
        }

        public virtual void OnClose()
        {
        }

        public virtual void OnSaveLayout()
        {
        }

        public virtual async Task Refresh(bool isUpdated)
        {
            if (DataProvider.IsClosed || ViewControl == null || ViewControl.Control.IsHandleCreated == false)
            {
                return;
            }

            ItemUniqueId currentItemUniqueId = DataProvider.SelectedItem;

            // Id 0 means nothing is selected, so the view is cleared to the default model.
            if (currentItemUniqueId.Id == 0)
            {
                ViewControl.Control.SafeInvoke((c) =>
                {
                    ViewControl.Model = default(TModel);
                });
                return;
            }

            TModel model = await GetModel();

            // Checked again after the await: if the pane closed or the selection moved meanwhile,
            // this model is stale and dropped.
            if (DataProvider.IsClosed || ViewControl == null || ViewControl.Control.IsHandleCreated == false || currentItemUniqueId.Id != DataProvider.SelectedItem.Id)
            {
                return;
            }

            // On an update, the shown model and the new one are compared as JSON; if the text is
            // equal, the content and scroll position are left alone.
            if (isUpdated)
            {
                TModel currentModel = default(TModel);

                ViewControl.Control.SafeInvoke((c) =>
                {
                    currentModel = ViewControl.Model;
                });

                string currentModelStr = currentModel.JsonSerialize();
                string modelStr = model.JsonSerialize();

                if (currentModelStr == modelStr)
                {
                    return;
                }
            }

            ViewControl.Control.SafeInvoke((c) =>
            {
                ViewControl.Model = model;
            });

            // Awaited before the scroll reset, so the reset follows the after-update step.
            await OnAfterUpdateContent(currentItemUniqueId);
            
            ViewControl.Control.ResetControlScrollPosition();
        }


        protected virtual void InitPreviewer()
        {

        }

        /// <summary>
        /// Waits the configured delay, then notifies the provider only if it is still open and the
        /// same item is still selected. Quick selection changes therefore notify only for the item
        /// that stays selected.
        /// </summary>
        protected async Task OnAfterUpdateContent(ItemUniqueId item)
        {
            if (item.Id == 0 || DataProvider.IsClosed)
            {
                return;
            }

            await Task.Delay(TimeSpan.FromSeconds(DataProvider.DeleySecondsForAfterUpdateContentAction));

            if (DataProvider.IsClosed)
            {
                return;
            }

            if (DataProvider.SelectedItem.Id != item.Id)
            {
                return;
            }

            await DataProvider.OnAfterUpdateContent(item, Preview.Name);
        }

        /// <summary>
        /// Dispatches by action type. An open action with a CustomAction gets the id read from the
        /// row plus an interactive context; other unmatched types do nothing.
        /// </summary>
        protected void ExecuteAction(ActionInfo actionInfo, DataRow dataRow)
        {
            OpenItemActionInfo openItemActionInfo = actionInfo as OpenItemActionInfo;

            if (openItemActionInfo != null)
            {
                if (openItemActionInfo.CustomAction != null)
                {
                    long openItemId = Convert.ToInt64(dataRow[openItemActionInfo.OpenItemIdFieldName]);
                    openItemActionInfo.CustomAction(openItemId, DataProvider.Portal.GetInteractive<IInteractive>());
                }
                else
                {
                    ExecuteOpenItem(openItemActionInfo, dataRow);
                }
            }
            else if (actionInfo is CreateItemActionInfo)
            {
                ExecuteCreateItem(actionInfo as CreateItemActionInfo, dataRow);
            }
            else if (actionInfo is InvokeDefaultItemActionInfo)
            {
                ExecuteInvokeDefault(actionInfo as InvokeDefaultItemActionInfo, dataRow);
            }
        }

        void ExecuteOpenItem(OpenItemActionInfo openItemActionInfo, DataRow dataRow)
        {
            long openItemId = Convert.ToInt64(dataRow[openItemActionInfo.OpenItemIdFieldName]);

            // Id 0 in the row means no item to open.
            if (openItemId == 0)
            {
                return;
            }

            DataProvider.Portal.OpenItem(openItemId).Show();
        }

        void ExecuteInvokeDefault(InvokeDefaultItemActionInfo invokeDefaultItemActionInfo, DataRow dataRow)
        {
            long itemId = Convert.ToInt64(dataRow[invokeDefaultItemActionInfo.ItemIdFieldName]);

            BusinessItem openedItem = DataProvider.Portal.OpenItem(itemId);
            openedItem.ExecuteAsInteractive<IInteractive>(_ =>
            {
                openedItem.InvokeDefaultAction();
            });

        }

        /// <summary>
        /// Opens the main item from the row, creates a child of the given type, copies row fields
        /// into its properties per setter and shows it. The main item is closed in finally even if
        /// creation or a setter fails.
        /// </summary>
        void ExecuteCreateItem(CreateItemActionInfo createItemActionInfo, DataRow dataRow)
        {
            long mainItemId = Convert.ToInt64(dataRow[createItemActionInfo.MainItemIdFieldName]);

            BusinessItem mainItem = DataProvider.Portal.OpenItem(mainItemId, BusinessItem.OpenStyle.Normal);

            try
            {
                BusinessItem newItem = mainItem.CreateItem(createItemActionInfo.CreateItemTypeGuid, false);

                if (createItemActionInfo.PropertySetters.IsEmpty() == false)
                {
                    foreach (CreateItemPropertySetterInfo setter in createItemActionInfo.PropertySetters)
                    {
                        newItem.Properties[setter.PropertyName].ManagedValue = dataRow[setter.SourceFieldName];
                    }
                }

                newItem.Show();
            }
            finally
            {
                mainItem.Close();
            }
        }
    }
}
