/*
 * A dialog business item for removing anchors. It shows the existing anchors in a list with the
 * Add menu entry removed. It records the key and caption of every item removed from the list. On
 * OK, it passes these records back through Runtime_DeletedAnchors.
 */
namespace Nortavex.Controls.TextEditor.Dialogs
{
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Infos;
    using OblaTec.BW2Browser.Tools;
    using OblaTec.BW2Browser.Forms;

    public class DeleteAnchorDialog : BusinessItem
    {

        #region Methods

        protected override void OnCreate()
        {
            base.OnCreate();
            this.Properties.Add("Runtime_Anchors", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            // Starts with an empty item list, so a reader finds an empty list, not null, when OK
            // is pressed without any removals.
            this.Properties.Add("Runtime_DeletedAnchors", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0).ListItems = new ListItems(true);
            // Collects removed anchors; it is filled by m_lstAnchors_AfterRemoveItem and handed
            // over only on OK.
            this.m_AnchorsForDelete = new ListItems(true);
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            if (e.Name == "Click")
            {
                if (sender.Name == "btnOK")
                {
                    // When nothing was removed, the empty list from OnCreate is left in place.
                    if (this.m_AnchorsForDelete.Count > 0)
                    {
                        this.Properties["Runtime_DeletedAnchors"].ListItems = this.m_AnchorsForDelete;
                    }
                    this.DialogResult = BW2DialogResult.OK;
                }
                else if (sender.Name == "btnCancel")
                {
                    this.DialogResult = BW2DialogResult.Cancel;
                }
            }
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            this.m_lstAnchors = (List)this.Host["lstAnchors"];
            this.m_lstAnchors.AfterRemoveItem += new List.AfterRemoveItemEventHandler(this.m_lstAnchors_AfterRemoveItem);
            // Removing the Add entry leaves removal as the only edit the list offers.
            this.m_lstAnchors.MenuItem.get_Item("Add").Remove();
            if (this.Properties["Runtime_Anchors"].ListItems != null &&
                this.Properties["Runtime_Anchors"].ListItems.Count > 0)
            {
                for (var i = 0; i < this.Properties["Runtime_Anchors"].ListItems.Count; i++)
                {
                    this.m_lstAnchors.abf.Add(this.Properties["Runtime_Anchors"].ListItems[i]);
                }
            }
        }

        protected override void OnDispose()
        {
            base.OnDispose();
            // The field is set only in OnLayout, so the check covers disposal when layout never
            // ran.
            if (this.m_lstAnchors != null)
            {
                this.m_lstAnchors.AfterRemoveItem -= new List.AfterRemoveItemEventHandler(this.m_lstAnchors_AfterRemoveItem);
            }
        }

        /// <summary>
        /// Runs after each removal. It keeps a selection in a non-empty list by selecting the first
        /// item, then records the removed item once.
        /// </summary>
        private void m_lstAnchors_AfterRemoveItem(ListItem Item)
        {
            if (this.m_lstAnchors.abf.SelectedItem == null && this.m_lstAnchors.abf.Count > 0)
            {
                this.m_lstAnchors.abf[0].Selected = true;
            }
            // The key check stops the same anchor from being recorded twice.
            if (!this.m_AnchorsForDelete.KeyExists(Item.Key))
            {
                this.m_AnchorsForDelete.Add(Item.Key, Item.CurrentCaption);
            }
        }

        #endregion

        #region Fields

        private ListItems m_AnchorsForDelete;

        private List m_lstAnchors;

        #endregion
    }
}
