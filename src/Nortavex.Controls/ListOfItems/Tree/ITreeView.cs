/*
 * Rows view shown as a tree, built from a key field and a parent field, with captions and images
 * for expand and collapse actions.
 */
using System.Drawing;

namespace Nortavex.Controls.ListOfItems.Tree
{
    public interface ITreeView : IRowsView
    {
        void SetTreeFields(string keyFieldName, string parentFieldName);
        
        void AddExpandCollapseAction(string expandCaption, Image expandImage, string collapseCaption, Image collapseImage);
    }
}
