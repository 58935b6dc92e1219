/*
 * Base list view contract over an object model. Init takes a skin, a back color and an init
 * action, and columns are added from info objects. Layouts are written to streams by
 * SaveLayoutToStream and read back by TryRestoreLayoutFromStream, which returns a bool.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using DevExpress.Utils;
using OblaTec.BW2Browser.Skin;
using Nortavex.Controls.Preview;

namespace Nortavex.Controls.ListOfItems
{
    public interface IListView : IViewControl<object>
    {
        void Init(ISkin skin, Color backColor, Action initAction);

        void AddColumn(AddColumnInfo info);

        void InitLocateFunc(Func<object, object> func);

        bool TryRestoreLayoutFromStream(Stream stream);

        void SaveLayoutToStream(Stream stream);

        void Refresh();
    }
}
