/*
 * Builds the ribbon's page-header area for an explorer: plain buttons for the menu item's children
 * and, when the business item allows it, a company lookup and a dependent company-site lookup. The
 * business item is reached only through reflection by method name, so those methods must exist on
 * its runtime type with matching signatures and return types. Picking a company writes it back,
 * reloads that company's site list and selects the business item's current site. Picking a site
 * writes it back as well.
 */
using System;
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraScheduler.Localization;

namespace Nortavex.Controls.Navigation
{
    internal class ExplorerActionElement : RibbonElement
    {
        /// <summary>
        /// Must be non-null before Add runs, since every reflected call starts from its runtime
        /// type.
        /// </summary>
        BusinessItem m_BusinessItem;
        /// <summary>
        /// Both are assigned only when the site lookup is created; the company handler uses them to
        /// swap the site list and selection.
        /// </summary>
        RepositoryItemLookUpEdit m_CompanySitesLookUpEdit;
        BarEditItem m_CompanySitesLookUp;

        public ExplorerActionElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection, BusinessItem containerItem) :
            base(owner, menuItemCollection)
        {
            m_BusinessItem = containerItem;
        }

        public override void Add(string rootKey, MenuItem mi)
        {
            foreach (MenuItem child in mi.GetChildren())
            {
                // The two combo-box entries are skipped here because AddComboBoxes builds them as
                // lookups instead of buttons.
                if (child.CaptionKey != "CompanyComboBox" && child.CaptionKey != "SiteComboBox")
                {
                    BarButtonItem barItem = CreateButtonItem(rootKey, child, true);
                    if (barItem != null)
                    {
                        m_RibbonControl.PageHeaderItemLinks.Add(barItem);
                    }
                }
            }

            if ((bool)m_BusinessItem.GetType().GetMethod("UserCompanySelectionEnabled").Invoke(m_BusinessItem, null) == true)
                AddComboBoxes(rootKey, mi);
        }


        private void AddComboBoxes(string rootKey, MenuItem mi)
        {
            // Company
            MenuItem miCom = mi.FindMenuItem("CompanyComboBox");
            if (miCom == null) // create menuitem if not exists.
                miCom = mi.Add("CompanyComboBox", "CompanyComboBox");
            // Each pair's Key is the company id stored as the lookup value, and its Value is the
            // text shown.
            List<KeyValuePair<int, string>> cmpList = (List<KeyValuePair<int, string>>)m_BusinessItem.GetType().GetMethod("GetUserCompanyList").Invoke(m_BusinessItem, null);
            int cmp = (int)m_BusinessItem.GetType().GetMethod("GetUserCompany").Invoke(m_BusinessItem, null);
            BarEditItem cmpBarItem = CreateLookUpItem(rootKey, miCom, cmpList, "Value", "Key", new EventHandler(m_ExplorerActionElement_CompanyValueChanged));
            if (cmpBarItem != null)
            {

                foreach (BarButtonItemLink item in (System.Collections.ReadOnlyCollectionBase)m_RibbonControl.PageHeaderItemLinks)
                {
                    item.ToString();
                }
                m_RibbonControl.PageHeaderItemLinks.Add(cmpBarItem);
            }

            // Companysite
            miCom = mi.FindMenuItem("SiteComboBox");
            if (miCom == null) // create menuitem if not exists.
                miCom = mi.Add("SiteComboBox", "SiteComboBox");
            List<string> items = new List<string>();
            items.Add("");
            // The site lookup starts with a single empty entry; its real list arrives when a
            // company is selected.
            BarEditItem siteBarItem = CreateLookUpItem(rootKey, miCom, items, "Value", "Key", new EventHandler(m_ExplorerActionElement_CompanySiteValueChanged));
            if (siteBarItem != null)
            {
                m_CompanySitesLookUp = siteBarItem;
                m_CompanySitesLookUpEdit = (RepositoryItemLookUpEdit)siteBarItem.Edit;
                m_RibbonControl.PageHeaderItemLinks.Add(siteBarItem);
            }

            // set the current index of the combobox
            if (cmpBarItem != null)
            {
                // The company is selected last, after the site editor fields are stored, because
                // the company change handler writes into them.
                cmpBarItem.EditValue = cmp;
            }
        }

        /// <summary>
        /// Builds a drop-down whose text cannot be typed, so a value can only be picked from the
        /// list. displayMemder names the shown column and valueMember the stored value. The result
        /// of ReplaceMenuItem does not stop creation here, so a new item is always returned.
        /// </summary>
        private BarEditItem CreateLookUpItem(string rootKey, MenuItem mi, object items, string displayMemder, string valueMember, EventHandler handler)
        {
            m_MenuItemCollection.ReplaceMenuItem(rootKey, mi);

            var barEditItem = new BarEditItem();
            barEditItem.Name = mi.Key;

            var riLookupEdit = new RepositoryItemLookUpEdit();
            riLookupEdit.DataSource = items;
            riLookupEdit.DisplayMember = displayMemder;
            riLookupEdit.ValueMember = valueMember;
            riLookupEdit.ShowHeader = false;
            riLookupEdit.ShowFooter = false;
            riLookupEdit.Columns.Add(new DevExpress.XtraEditors.Controls.LookUpColumnInfo(displayMemder));
            riLookupEdit.UseDropDownRowsAsMaxCount = true;
            riLookupEdit.UseReadOnlyAppearance = true;
            riLookupEdit.BestFit();
            riLookupEdit.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor;
            m_RibbonControl.RepositoryItems.Add(riLookupEdit);

            barEditItem.EditValueChanged += handler.Invoke;
            barEditItem.Edit = riLookupEdit;
            barEditItem.Width = 150;
            m_RibbonControl.Items.Add(barEditItem);
            this.m_MenuItemCollection.Add(rootKey, mi, barEditItem);
            return barEditItem;
        }

        void m_ExplorerActionElement_CompanyValueChanged(object sender, EventArgs e)
        {
            // EditValue is unboxed to int, so the lookup must hold an int company id when this
            // runs.
            int cmpid = (int)((BarEditItem)sender).EditValue;
            // set mandatorid to businessobject
            m_BusinessItem.GetType().GetMethod("SetUserCompany").Invoke(m_BusinessItem, new object[] { cmpid });

            // fill companysites List for combobox, set item if found
            List<KeyValuePair<int, string>> items = (List<KeyValuePair<int, string>>)m_BusinessItem.GetType().GetMethod("GetUserCompanySiteList").Invoke(m_BusinessItem, new object[] { cmpid });
            int cmpsite = (int)m_BusinessItem.GetType().GetMethod("GetUserCompanySite").Invoke(m_BusinessItem, null);
            // The site list is replaced before the selection is set, so the current site id is
            // matched against the new company's sites.
            m_CompanySitesLookUpEdit.DataSource = items;
            m_CompanySitesLookUp.EditValue = cmpsite;
        }

        void m_ExplorerActionElement_CompanySiteValueChanged(object sender, EventArgs e)
        {
            int cmpsite = (int)((BarEditItem)sender).EditValue;
            // set mandatorsiteid to businessobject
            m_BusinessItem.GetType().GetMethod("SetUserCompanySite").Invoke(m_BusinessItem, new object[] { cmpsite });
        }
    }
}
