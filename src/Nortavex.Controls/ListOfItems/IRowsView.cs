/*
 * List view with rows, adding per-field cell click actions that receive the mouse button, an int
 * and the DataRow, plus format rules.
 */
using System;
using System.Data;
using System.Windows.Forms;
using Nortavex.Controls.Preview;

namespace Nortavex.Controls.ListOfItems
{
    public interface IRowsView : IListView
    {
        void AddRowCellClickAction(string fieldName, Action<MouseButtons, int, DataRow> action);

        void AddFormatRule(AddFormatRuleInfo info);
    }
}
