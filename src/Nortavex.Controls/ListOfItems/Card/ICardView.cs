/*
 * Card-style list view contract extending IListView. Callers register click and double-click
 * actions on card captions or named field values. They also set the caption field, a caption image
 * chosen per DataRow, card image bytes read per row, the view mode and the minimum card size.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

namespace Nortavex.Controls.ListOfItems.Card
{
    public interface ICardView : IListView
    {
        void AddCardCaptionDoubleClickAction(Action<object> action);

        void AddFieldValueDoubleClickAction(string fieldName, Action<object> action);

        void AddFieldValueClickAction(string fieldName, Action<object> action);

        void InitCardCaptionFormat(string captionFieldName);

        void InitCardCaptionImage(Func<DataRow, Image> getImageFunc);

        void InitCardImage(string fieldName, Size size, Func<DataRowView, Byte[]> getImageDataFunc);

        void InitViewMode(string name);

        void InitCardMinSize(Size size);
    }
}
