/*
 * A modal dialog with two combo boxes for choosing a company and a site. Both are bound two-way to
 * Model.Item. GetLayoutItem creates the editors, and OnLoad uses them to fill the site list
 * through Model.GetSitesFunc. The site list is reloaded again each time the company changes.
 */
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraLayout;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Nortavex.Controls.CompanySite
{
	/// <summary>
	/// The company site view.
	/// </summary>
	internal class CompanySiteView : ModalViewBase<CompanySiteLayout, CompanySiteItem, CompanySiteModel>, ICompanySiteView
	{
		private ComboBoxEdit companyEdit;

		private ComboBoxEdit siteEdit;

		/// <summary>
		/// Each refresh increments this counter. A load that finishes after a newer one has started
		/// discards its results.
		/// </summary>
		private int siteRefreshVersion;

		protected override Icon GetFormIcon()
		{
			return null;
		}

		protected override Size GetFormSize()
		{
			return new Size(368, 150);
		}

		protected override CompanySiteItem GetItem()
		{
			return Model.Item;
		}

		protected override async void OnLoad(System.EventArgs e)
		{
			base.OnLoad(e);
			await RefreshSiteEdit(true);

			// The handler is attached only after the first load, so filling the site list at
			// startup does not reset the bound site.
			companyEdit.EditValueChanged += async (s, se) => await RefreshSiteEdit();
		}

		protected override BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
		{
			InitCompanyEdit();
			InitSiteEdit();

			LayoutControlItem item = layoutControl.AddItem(Model.Layout.CompanyCaption, companyEdit);
			item.ControlAlignment = ContentAlignment.MiddleRight;

			item = layoutControl.AddItem(Model.Layout.SiteCaption, siteEdit, item);
			item.ControlAlignment = ContentAlignment.MiddleRight;

			item = layoutControl.AddItem(new EmptySpaceItem(), item);

			return item;
		}

		private void InitCompanyEdit()
		{
			companyEdit = new ComboBoxEdit();
			foreach (var company in Model.Companies)
			{
				companyEdit.Properties.Items.Add(company);
			}

			companyEdit.Properties.ImmediatePopup = true;
			companyEdit.Properties.TextEditStyle = TextEditStyles.HideTextEditor;
			// With OnPropertyChanged, a company choice is written to Model.Item immediately rather
			// than on validation.
			companyEdit.DataBindings.Add("EditValue", Model.Item, "Company").DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
		}

		private void InitSiteEdit()
		{
			siteEdit = new ComboBoxEdit();
			siteEdit.Properties.ImmediatePopup = true;
			siteEdit.Properties.TextEditStyle = TextEditStyles.HideTextEditor;
			siteEdit.DataBindings.Add("EditValue", Model.Item, "Site").DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged;
		}

		private async Task RefreshSiteEdit(bool isLoad = false)
		{
			siteEdit.Enabled = false;
			if (!isLoad)
			{
				// This entity has Id 0, and EntityInfo compares entities by Id, so it counts as
				// equal to any entity whose Id is 0.
				siteEdit.EditValue = new EntityInfo { Name = string.Empty };
			}

			siteEdit.Properties.Items.Clear();
			int version = ++siteRefreshVersion;

			ICollection<EntityInfo> sites = null;
			// With no company selected, companyId is null and 0 is passed to GetSitesFunc.
			int? companyId = (companyEdit.EditValue as EntityInfo)?.Id;
			await InteractiveContext.ExecuteAsInteractiveAsync(async i => sites = (await Model.GetSitesFunc(i, companyId ?? 0)).ToList());
			// Suppose the company changes twice quickly, starting loads 1 and 2. When load 1
			// finishes, siteRefreshVersion is already 2, so load 1 returns here. The editor stays
			// disabled until load 2 fills it.
			if (version != siteRefreshVersion)
			{
				return;
			}

			foreach (var site in sites)
			{
				siteEdit.Properties.Items.Add(site);
			}

			siteEdit.Enabled = true;
		}
	}
}
