/*
 * Base for list-style previews such as the card and tree previewers. CreateViewControl initializes
 * the injected view with the host skin and back color and hands it InitView. InitView adds one
 * column per configured column and then restores the saved layout. GetModel loads the view's SQL
 * into a DataTable and turns RTF cells in "rtf" columns into plain text. OnSaveLayout writes the
 * view's layout back to user settings under a key made from the previewer type and preview name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Controls.ListOfItems;
using DisplayFormatInfo = Nortavex.Controls.ListOfItems.DisplayFormatInfo;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Previews.Models;
using Nortavex.Utils;

namespace Nortavex.Previews.Previewer.ListOfItems
{
    abstract class ListPreviewerBase<TViewListInfo, TListView> : PreviewerBase<object, TListView, TViewListInfo>
        where TViewListInfo : ViewListInfo
        where TListView : IListView
    {
        protected TListView View { get; private set; }
        
        /// <summary>
        /// For example, a TreePreviewer for a preview named Tasks uses "TreePreviewer_Tasks";
        /// saving and loading must use the same key.
        /// </summary>
        string UserSettingsKey => GetType().Name + "_" + Preview.Name;

        /// <summary>
        /// Holds texts fetched from the item text service, keyed "itemId_format"; it lives as long
        /// as this previewer and is never cleared.
        /// </summary>
        IDictionary<string, string> itemTextDictionary = new Dictionary<string, string>();

        /// <summary>
        /// CacheFormatInfo values that make a column show a picture instead of text.
        /// </summary>
        private readonly HashSet<string> pictureDisplayTypes = new HashSet<string>
        {
            "picturename",
            "image"
        };

        public ListPreviewerBase(TListView view)
        {
            View = view;
        }

        protected override TListView CreateViewControl(Color backColor)
        {
            // InitView is handed to the view as a callback rather than called here; the same
            // injected view is returned.
            View.Init(DataProvider.Host.Skin, backColor, InitView);

            return View;
        }

        public override void OnSaveLayout()
        {
            base.OnSaveLayout();

            // Nothing is saved before the view control has been created.
            if (ViewControl == null)
            {
                return;
            }

            DataProvider.UserSettings.SaveUserSetting(UserSettingsKey, s => View.SaveLayoutToStream(s));
        }
        protected virtual void InitView()
        {
            // With no configured columns, InitView returns before restoring the saved layout.
            if (ViewType.Columns.IsEmpty())
            {
                return;
            }

            foreach (var column in ViewType.Columns)
            {
                var addColumnInfo = new AddColumnInfo()
                {
                    FieldName = column.FieldName,
                    Caption = new ColumnCaptionInfo
                    {
                        Text = DataProvider.Portal.Translation.GetTranslationText(column.CaptionKey),
                        Image = column.CaptionPictureName.IsEmpty() ? null : DataProvider.Portal.Images.GetImage(column.CaptionPictureName),
                    },
                    DisplayFormat = column.DisplayFormat == null ? null : new DisplayFormatInfo
                    {
                        FormatTypeName = column.DisplayFormat.FormatTypeName,
                        FormatString = column.DisplayFormat.FormatString,
                    },
                    FontStyleName = column.FontStyleName,
                    CustomUnboundColumnDataFunc = column.CacheFormatInfo.IsEmpty() == true ? null : new Func<object, object>(row =>
                    {
                        // For columns with a CacheFormatInfo, this computes each cell per row:
                        // "image" treats the field as a portal image name, and every other format
                        // treats it as an item id.
                        if (column.CacheFormatInfo == "image")
                        {
                            string imageName = (row as DataRowView)[column.FieldName]?.ToString();
                            return DataProvider.Portal.Images.GetImage(imageName).ConvertToBytes();
                        }

                        long itemId = Convert.ToInt64((row as DataRowView)[column.FieldName]);
                        
                        // An id of 0 gives an empty cell.
                        if (itemId == 0)
                        {
                            return string.Empty;
                        }

                        // Items in the portal cache are read from it directly; for the
                        // "picturename" format, the cached text is an image name and is returned
                        // as image bytes.
                        if (DataProvider.Portal.Cache.CacheExists(itemId))
                        {
                            var cachedValue = DataProvider.Portal.Cache.GetItemText(itemId, column.CacheFormatInfo);

                            if (column.CacheFormatInfo == "picturename")
                            {
                                return DataProvider.Portal.Images.GetImage(cachedValue).ConvertToBytes();
                            }
                            
                            return cachedValue;
                        }
                        
                        // Otherwise the text service is used, with results kept per id and format;
                        // for example, id 42 with format F is stored under "42_F".
                        string key = $"{itemId}_{column.CacheFormatInfo}";

                        if (itemTextDictionary.TryGetValue(key, out string value))
                        {
                            return value;
                        }

                        try
                        {
                            value = ContainerFactory.GetItem<IBusinessItemTextService>().GetText(itemId, column.CacheFormatInfo);
                            itemTextDictionary.Add(key, value);
                        }
                        catch(Exception exc)
                        {
                            // A failed lookup is logged and cached as an empty string, so the
                            // service is not asked for that key again.
                            DataProvider.PreviewTrace.Error1(exc, $"Failed to load translation for preview for id {itemId}");
                            itemTextDictionary.Add(key, string.Empty);
                        }

                        return value;
                    }),
                    DisplayType = GetDisplayType(column),
                    IsHidden = column.IsHidden,
                    Width = column.Width,
                    MinWidth = column.MinWidth,
                    MaxWidth = column.MaxWidth
                };

                View.AddColumn(addColumnInfo);
            }

            InitGridViewUserSettings();
        }

        protected async override Task<object> GetModel()
        {
            string sql = GetSql();

            // The second argument to GetDataTable is true here, where the chart previewer passes
            // false.
            var dataTable = (await DataProvider.GetTableAsync(sql)).GetDataTable("", true);
            
            ReplaceRtfToPlainText(dataTable);

            return dataTable;     
        }

        /// <summary>
        /// Rewrites cells in place. For each column whose DisplayFormat.FormatString is "rtf",
        /// values recognized as RTF are replaced by plain text, and all other values are left as
        /// they are. An empty table is left untouched.
        /// </summary>
        protected void ReplaceRtfToPlainText(DataTable dataTable)
        {
            if (dataTable.Rows.Count > 0)
            {
                foreach (ViewColumnInfo viewColumnInfo in ViewType.Columns)
                {
                    if (viewColumnInfo?.DisplayFormat?.FormatString == "rtf")
                    {
                        for (int i = 0; i < dataTable.Rows.Count; i++)
                        {
                            string rowText = dataTable.Rows[i].Field<string>(viewColumnInfo.FieldName);
                            
                            if (FormattedTextConverter.IsRtf(rowText))
                            {
                                rowText = FormattedTextConverter.ConvertRtfToPlainText(rowText);
                                dataTable.Rows[i][viewColumnInfo.FieldName] = rowText;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Virtual, so a derived previewer can supply a different query.
        /// </summary>
        protected virtual string GetSql()
        {
            return DataProvider.GetSQL(ViewType.SQL);
        }

        void InitGridViewUserSettings()
        {
           // Restores a stored layout for UserSettingsKey into the view, reading the stream from
           // the stored value.
           DataProvider.UserSettings.LoadUserSetting(UserSettingsKey, s=>View.TryRestoreLayoutFromStream(s), v => v.GetStream());
        }

        /// <summary>
        /// The "picturename" and "image" formats win over IsHyperLink, so a picture column is never
        /// shown as a link; a null column gives None.
        /// </summary>
        private DisplayTypeEnum GetDisplayType(ViewColumnInfo columnInfo)
        {
            if (columnInfo == null)
            {
                return DisplayTypeEnum.None;
            }

            if (!columnInfo.CacheFormatInfo.IsEmpty() && pictureDisplayTypes.Contains(columnInfo.CacheFormatInfo))
            {
                return DisplayTypeEnum.Picture;
            }

            if (columnInfo.IsHyperLink)
            {
                return DisplayTypeEnum.HyperLink;
            }

            return DisplayTypeEnum.None;
        }
    }
}
