/*
 * Configures a tree preview: after the base columns, format rules and actions are set up, rows are
 * linked into a tree by the key and parent fields.
 */
using Nortavex.Controls.ListOfItems.Tree;
using Nortavex.BW2Client.Extensions;
using Nortavex.Previews.Models;

namespace Nortavex.Previews.Previewer.ListOfItems.Tree
{
    class TreePreviewer : RowsPreviewerBase<ViewTreeInfo, ITreeView>
    {
        public TreePreviewer(ITreeView view) : base(view)
        {
        }

        protected override void InitView()
        {
            base.InitView();

            View.SetTreeFields(ViewType.KeyFieldName, ViewType.ParentFieldName);

            // Adds expand-all and collapse-all commands with translated captions and portal icons.
            View.AddExpandCollapseAction(DataProvider.Portal.Translation.GetTranslationText("ExpandAll"),
                DataProvider.Portal.Images.GetImage("expandall"),
                DataProvider.Portal.Translation.GetTranslationText("CollapseAll"), 
                DataProvider.Portal.Images.GetImage("collapseall"));
        }
    }
}
