/*
 * Shows the user's service orders in a grid whose layout and status filter are kept in the widget
 * settings. Init stores the view info and saved settings and defers grid creation to the Load
 * event. GridViewInit, passed to gridView.Init, adds five columns, restores any saved layout and
 * disables grouping. A left click on an order number opens the selected order, and the status
 * picker rewrites the stored filter id and reloads. SaveWidgetSettings turns the current layout
 * into UTF-8 text inside the settings, and GridViewInit decodes that text on the next start.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.Utils;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Grid;

namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    internal class MyServiceOrdersDesktopItem : DesktopBaseItem<MyServiceOrdersViewInfo>, IMyServiceOrdersDesktopItem, ISaveSettings
    {
        private readonly IGridView gridView;

        private MyServiceOrdersSettingsInfo widgetSettings;

        public MyServiceOrdersDesktopItem(IGridView gridView, ISkin skin) : base(skin)
        {
            this.gridView = gridView;
        }

        public void Init(MyServiceOrdersViewInfo info)
        {
            this.info = info;
            widgetSettings = this.info.GetWidgetSettingsFunc();
            Load += OnLoad;
        }

        private void InitControl()
        {
            gridView.Init(skin, skin.FormSkin.BackColor, GridViewInit);
            var control = gridView.Control;
            control.Dock = DockStyle.Fill;
            control.Parent = this;
        }

        private void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }

        /// <summary>
        /// Fetches rows for the stored filter id, which is still 0 when nothing has been chosen,
        /// and assigns them through SafeInvoke.
        /// </summary>
        protected override async Task LoadData()
        {
            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                var model = await info.GetItemsFunc(i, widgetSettings.SelectedFilterId);

                this.SafeInvoke(c => gridView.Model = model);
            });
        }

        private void GridViewInit()
        {
            // Dates are shown as a two-digit day and month and a four-digit year, separated by
            // dots.
            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo
                {
                    Text = info.DateColCaption
                },
                FieldName = "Date",
                DisplayFormat = new DisplayFormatInfo
                {
                    FormatTypeName = FormatType.DateTime.ToString(),
                    FormatString = "dd.MM.yyyy"
                }
            });

            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo
                {
                    Text = info.ServiceOrderNumberColCaption
                },
                FieldName = "ServiceOrderNumber",
                ColumnFont = info.ColLinkFont,
            });

            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo
                {
                    Text = info.AddressColCaption
                },
                FieldName = "Address",
            });

            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo
                {
                    Text = info.ContactColCaption
                },
                FieldName = "Contact"
            });

            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo
                {
                    Text = info.SubjectColCaption
                },
                FieldName = "Subject"
            });

            // The layout is restored only after all five columns exist and only when a saved
            // string is present. The string is turned back into the UTF-8 bytes that
            // SaveWidgetSettings produced.
            if (!string.IsNullOrEmpty(widgetSettings.GridLayout))
            {
                using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(widgetSettings.GridLayout)))
                {
                    gridView.TryRestoreLayoutFromStream(stream);
                }
            }

            // Called after the restore, so it is applied last.
            gridView.DisableGrouping();


            // Acts on left-button clicks only, at any click count. The order opened is the first
            // selected row, or null if nothing is selected or the row has another type.
            gridView.AddRowCellClickAction("ServiceOrderNumber", async (button, clicks, dataRow) =>
            {
                if (button != MouseButtons.Left)
                {
                    return;
                }

                var selectedItem = gridView.GetSelected().ToList().FirstOrDefault() as MyServiceOrdersItemInfo;

                await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                {
                    await info.OpenItemAction(i, selectedItem);
                });
            });
        }

        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            var items = info.FilterStatusCaptions
                            .Select(i => new DesktopItemActionSelectionItemInfo<long>
                            {
                                Value = i.Key,
                                Text = i.Value.Text,
                                Image = i.Value.Image
                            }).ToArray();

            yield return new DesktopItemActionSelectionInfo
            {
                Items = items,
                SelectedItem = widgetSettings != null && widgetSettings.SelectedFilterId != default(long)
                ? items.First(i => i.Value == widgetSettings.SelectedFilterId) : items[0],
                Action = async (s, item) =>
                {
                    // The picked id replaces the stored one and the grid reloads with it.
                    widgetSettings.SelectedFilterId = (s as DesktopItemActionSelectionItemInfo<long>).Value;
                    await LoadData();
                },
                Image = info.FilterIcon
            };

            yield return new DesktopItemActionButtonInfo
            {
                Image = info.CreateServiceOrdersCaption.Image,
                Text = info.CreateServiceOrdersCaption.Text,
                Action = async (s, e) =>
                {
                    await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                        await info.CreateServiceOrdersAction(i));
                }
            };
        }

        public void SaveWidgetSettings()
        {
            // The layout is written first so the settings handed to the host carry the current
            // grid state; the bytes are decoded as UTF-8 and stored as a string.
            using (var stream = new MemoryStream())
            {
                gridView.SaveLayoutToStream(stream);

                widgetSettings.GridLayout = Encoding.UTF8.GetString(stream.ToArray());

                info.SaveWidgetSettingsAction(widgetSettings);
            }
        }
    }
}
