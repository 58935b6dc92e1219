/*
 * Holds one dashboard's definition XML in its "Dashboard_DefinitionXML" property and fills it from
 * the tbw2Dashboards row with a given ID. A definition is loaded at three points: on create, when
 * the item has a nonzero ID, from the default-dashboard property; whenever that property changes;
 * and when the user picks a dashboard through the "Open" menu. m_LoadedDashboardId remembers the
 * last ID actually loaded and is handed to the browse dialog. Layout shows the host's toolbar,
 * status bar and Settings container only inside an ExtendedFormHost. Otherwise it hides them and
 * puts the Open menu into the dashboard control's own toolbar.
 */
using System;
using System.Windows.Forms;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.ObjectModel;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;

namespace Nortavex.Controls.Dashboard
{
	public class DashboardView : BusinessItem
	{
		/// <summary>
		/// ID of the last dashboard whose definition was copied into the property. It stays 0 until
		/// a load passes the permission check, and a missing row or denied permission leaves it
		/// unchanged.
		/// </summary>
		private long m_LoadedDashboardId;

		/// <summary>
		/// Read from the property on each access. Convert.ToInt64 turns a null value into 0, which
		/// LoadDashboardDefinition treats as no dashboard.
		/// </summary>
		private long DefaultDashboardId => Convert.ToInt64(base.Properties["DashboardView_Default_Dashboard_ID"].Value);

		/// <summary>
		/// A value of 0 means the Open browse gets no SQL filter.
		/// </summary>
		private long DashboardBusinessObjectId => Convert.ToInt64(base.Properties["DashboardView_BusinessObject_ID"].Value);

		/// <summary>
		/// Copies the definition XML into the property only when the row exists and the user may
		/// execute it. An ID of 0, no row, or no permission returns without touching the property
		/// or m_LoadedDashboardId.
		/// </summary>
		private void LoadDashboardDefinition(long dashboardId)
		{
			if (dashboardId == 0L)
			{
				return;
			}
			Table tableNoCacheUpdate = base.Portal.GetTableNoCacheUpdate("SELECT Dashboard_SecurityGroup_Guid, Dashboard_DefinitionXML FROM tbw2Dashboards WHERE Dashboard_ID = " + dashboardId);
			if (tableNoCacheUpdate.RowCount <= 0)
			{
				return;
			}
			string text = Convert.ToString(tableNoCacheUpdate.GetValue(0, "Dashboard_SecurityGroup_Guid"));
			// An empty security group guid counts as unrestricted. Otherwise Execute permission on
			// that group is required.
			if (string.IsNullOrEmpty(text) || base.Portal.User.HasPermission(text, ItemPermission.Execute))
			{
				base.Properties["Dashboard_DefinitionXML"].Value = Convert.ToString(tableNoCacheUpdate.GetValue(0, "Dashboard_DefinitionXML"));
				m_LoadedDashboardId = dashboardId;
			}
		}

		protected override void OnCreate()
		{
			base.OnCreate();
			// The property must exist before LoadDashboardDefinition, called just below, writes to
			// it.
			base.Properties.Add("Dashboard_DefinitionXML", BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, ListStrict: true, PropertyInfo.ContentType.ctNormal);
			if (base.ID != 0)
			{
				LoadDashboardDefinition(DefaultDashboardId);
			}
			// The key "Open" is what DashboardView_OnFillToolbar and OnMenuItemClickInternal look
			// up.
			base.Menus.Add("Open", "Open", "containerexpanded");
		}

		protected override void OnLayout()
		{
			base.OnLayout();
			// Outside an ExtendedFormHost the host chrome is hidden and the dashboard control
			// shows the Open menu in its own toolbar instead.
			if (!(base.Host is ExtendedFormHost))
			{
				base.Host.ToolBar.Visible = false;
				base.Host.StatusBar.Visible = false;
				base.Host.get_Container("Settings").Visible = false;
				((DashboardControl)base.Host["DashboardControl1"]).OnFillToolbar += DashboardView_OnFillToolbar;
			}
			else
			{
				base.Host.ToolBar.Visible = true;
				base.Host.StatusBar.Visible = true;
				base.Host.get_Container("Settings").Visible = true;
			}
		}

		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);
			// Only a change of the default dashboard ID triggers a reload. The ordinal comparison
			// is case-sensitive.
			if (string.CompareOrdinal(sender.Name, "DashboardView_Default_Dashboard_ID") == 0)
			{
				LoadDashboardDefinition(DefaultDashboardId);
			}
		}

		private void DashboardView_OnFillToolbar(ToolBar t)
		{
			// Position 0 makes Open the first toolbar entry.
			t.AddAtPosition(base.Menus["Open"], 0);
		}

		protected override void OnMenuItemClickInternal(MenuItem sender, MouseButtons Button)
		{
			base.OnMenuItemClickInternal(sender, Button);
			if (string.CompareOrdinal(sender.Key, "Open") != 0)
			{
				return;
			}
			// Browse reports the button through this ref variable. It starts as OK.
			MessageBoxButton pressedButton = MessageBoxButton.OK;
			string SQLFilter = string.Empty;
			if (DashboardBusinessObjectId != 0L)
			{
				SQLFilter = "Dashboard_BusinessObject_ID = " + DashboardBusinessObjectId;
			}
			// m_LoadedDashboardId is passed as the current value and the optional business-object
			// filter narrows the list. The chosen dashboard ID is returned.
			long dashboardId = Browse("8c15c8ac-65dc-43c3-943b-7e4c10e9b59d", m_LoadedDashboardId, SQLFilter, null, ref pressedButton);
			// A button other than OK, or a returned ID of 0, keeps the current dashboard.
			if (pressedButton == MessageBoxButton.OK && dashboardId != 0L)
			{
				LoadDashboardDefinition(dashboardId);
			}
		}
	}
}
