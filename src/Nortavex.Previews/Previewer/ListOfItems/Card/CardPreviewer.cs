/*
 * Configures a card-style list preview. InitView extends the base column setup with an optional
 * caption field, caption image, view mode, minimum card size, per-card image and double-click
 * actions. Each of these is applied only when the view type defines it. Double-click handlers pass
 * the clicked row to ExecuteAction.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using static OblaTec.BW2Browser.ImageCache;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.ListOfItems.Card;
using Nortavex.Previews.Models;
using Nortavex.Utils;

namespace Nortavex.Previews.Previewer.ListOfItems.Card
{
    class CardPreviewer : ListPreviewerBase<ViewCardInfo, ICardView>
    {
        /// <summary>
        /// Portal image used whenever a card has no image data of its own.
        /// </summary>
        private const string noImageName = "ContactPicturePlaceholder";

        public CardPreviewer(ICardView view) : base(view)
        {
        }

        protected override void InitView()
        {
            base.InitView();

            if (!ViewType.CaptionFieldName.IsEmpty())
            {
                View.InitCardCaptionFormat(ViewType.CaptionFieldName);
            }

            if (!Preview.ImageName.IsEmpty())
            {
                // The same 16x16 portal image is returned for every card; the row argument is not
                // used.
                View.InitCardCaptionImage(dataRow => DataProvider.Portal.Images.GetImage(Preview.ImageName, new Size(16, 16), MatchingRule.Resize));
            } 

            if (!ViewType.ViewModeName.IsEmpty())
            {
                View.InitViewMode(ViewType.ViewModeName);
            }

            if (ViewType.CardMinSize != null)
            {
                View.InitCardMinSize(new Size(ViewType.CardMinSize.Width, ViewType.CardMinSize.Height));
            }

            InitCardImage();

            InitActions();
        }

        /// <summary>
        /// Per-card images come either from a portal image named by the row's field or from raw
        /// bytes stored in that field, at the configured size.
        /// </summary>
        private void InitCardImage()
        {
            if(ViewType.CardImage == null)
            {
                return;
            }

            Size size = new Size(ViewType.CardImage.Size.Width, ViewType.CardImage.Size.Height);
            // The placeholder is loaded once here and shared by every row that yields no bytes.
            byte[] noImageData = DataProvider.Portal.Images.GetImage(noImageName, size).ConvertToBytes();

            View.InitCardImage(ViewType.CardImage.FieldName, size, dataRow =>
            {
                // With portal resources, the field value is taken as an image name; otherwise a
                // value that is not a byte array becomes null and gets the placeholder.
                byte[] data = ViewType.CardImage.IsFromPortalResource ? DataProvider.Portal.Images.GetImage(dataRow[ViewType.CardImage.FieldName].ToString(), size).ConvertToBytes() : dataRow[ViewType.CardImage.FieldName] as byte[];

                if (data == null)
                {
                    data = noImageData;
                }

                return data;
            });
        }

        private void InitActions()
        {
            if (ViewType.Actions.IsEmpty())
            {
                return;
            }

            // Only these two event names are recognized; actions with any other EventName are
            // ignored.
            var actionMethodDictionary = new Dictionary<string, Action<ActionInfo>>
            {
                { "CardCaptionDoubleClickAction", InitCardCaptionDoubleClickAction },
                { "FieldValueDoubleClickAction", InitFieldValueDoubleClickAction }
            };

            foreach (var action in ViewType.Actions)
            {
                if (actionMethodDictionary.ContainsKey(action.EventName))
                {
                    actionMethodDictionary[action.EventName](action);
                }
            }
        }

        private void InitCardCaptionDoubleClickAction(ActionInfo actionInfo)
        {
            // The row object is cast to DataRowView to reach the underlying DataRow that
            // ExecuteAction needs.
            View.AddCardCaptionDoubleClickAction(rowView =>
            {
                ExecuteAction(actionInfo, (rowView as DataRowView).Row);
            });
        }

        private void InitFieldValueDoubleClickAction(ActionInfo actionInfo)
        {
            View.AddFieldValueDoubleClickAction(actionInfo.EventFieldName, rowView =>
            {
                ExecuteAction(actionInfo, (rowView as DataRowView).Row);
            });
        }
    }
}
