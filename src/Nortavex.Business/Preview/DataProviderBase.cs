/*
 * Adapts a wrapped preview data provider so it can also serve as a control data provider. Most
 * properties and calls pass straight through to the wrapped instance. The selected item is the
 * exception: it is held locally, and it feeds both BOID and the SQL context variables. Query
 * methods prepend DECLARE statements for the selected item, the current user, the admin flag and
 * the language. They then run the wrapped provider's placeholder replacement on each query and
 * send the batch to Portal. Form, action and relation members throw NotSupportedException. Derived
 * classes only supply embedded images.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.FinancialMessages;
using Environment = System.Environment;

namespace Nortavex.Business.Preview
{
	public abstract class DataProviderBase : Nortavex.Previews.IPreviewDataProvider, OblaTec.BW2Browser.IControlDataProvider
	{
		private readonly Nortavex.Previews.IPreviewDataProvider dataProvider;
		/// <summary>
		/// Derived classes return the embedded images for the given property.
		/// </summary>
		public abstract Dictionary<string, byte[]> GetEmbeddedImages(string propertyName);

		public DataProviderBase(Nortavex.Previews.IPreviewDataProvider dataProvider)
		{
			this.dataProvider = dataProvider;
		}

		#region IControlDataProvider Members

		public OblaTec.BW2Browser.Portal Portal => dataProvider.Portal;
		public OblaTec.BW2Browser.Forms.FormHost Host => dataProvider.Host;
		public OblaTec.BW2Browser.IUserSetting UserSettings => dataProvider.UserSettings;

		public OblaTec.BW2Browser.Tools.Menus Menus => dataProvider.Menus;
		public OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo ActionCallerInfo
		{
			get => dataProvider.ActionCallerInfo;
			set => dataProvider.ActionCallerInfo = value;
		}

		/// <summary>
		/// Starts as Empty and is changed only through SetSelectedItem. It is never forwarded to
		/// the wrapped provider.
		/// </summary>
		private Nortavex.ObjectModel.ItemUniqueId selectedItem = Nortavex.ObjectModel.ItemUniqueId.Empty;
		public Nortavex.ObjectModel.ItemUniqueId SelectedItem => selectedItem;
		public void SetSelectedItem(Nortavex.ObjectModel.ItemUniqueId value)
		{
			// Setting the same value returns early, so repeated calls have no effect.
			if (selectedItem == value)
				return;
			selectedItem = value;
		}


		/// <summary>
		/// Comes from the local selected item, not from the wrapped provider.
		/// </summary>
		public long BOID => SelectedItem.Boid;
		public bool IsClosed => dataProvider.IsClosed;

		public bool Enabled => dataProvider.Enabled;
		public bool ReadOnly => dataProvider.ReadOnly;
		public bool IsNew => dataProvider.IsNew;

		/// <summary>
		/// This wrapper supplies no style, so reading the property throws.
		/// </summary>
		public OblaTec.BW2Browser.Forms.Style CurrentStyle => throw new NotSupportedException();

		public System.Diagnostics.TraceSource PreviewTrace => dataProvider.PreviewTrace;
		public int DeleySecondsForAfterUpdateContentAction => dataProvider.DeleySecondsForAfterUpdateContentAction;

		public string PictureKey => throw new NotSupportedException();

		public long ID => dataProvider.ID;

		public Nortavex.ObjectModel.ItemUniqueId UniqueId => throw new NotSupportedException();

		public Nortavex.Previews.Models.LayoutInfo GetLayoutConfig()
		{
			return dataProvider.GetLayoutConfig();
		}
		/// <summary>
		/// A null info gives null. A TemplateSQLInfo has its text passed through Portal.ReplaceSQL.
		/// Any other info is returned as its ToString text, unchanged.
		/// </summary>
		public string GetSQL(Nortavex.Previews.Models.SQLBaseInfo info)
		{
			if (info == null)
				return null;

			string sql = info.ToString();

			if (info is Nortavex.Previews.Models.TemplateSQLInfo)
			{
				return Portal.ReplaceSQL(sql);
			}

			return sql;
		}

		public async Task<OblaTec.BW2Browser.Tools.Table> GetTableAsync(string sql)
		{
			// The single query is batched under the key "sql", so it gets the same context
			// variables and replacement as a multi-query call. First() throws if Portal returns no
			// tables.
			var tables = await GetTablesAsync(new Dictionary<string, string>() { { "sql", sql } });

			return tables.First().Value;
		}

		public async Task<IDictionary<string, IEnumerable<Nortavex.BW2Client.Extensions.ITableRow>>> GetTableRowsAsync(IDictionary<string, string> sqls)
		{

			// The rewrite must come before the Portal call, because the raw queries can still hold
			// placeholders and have no variable declarations.
			sqls = ReplaceSqlInPreviewQueries(sqls);

			return await Portal.GetTableRowsAsync(sqls);
		}

		public async Task<IDictionary<string, OblaTec.BW2Browser.Tools.Table>> GetTablesAsync(IDictionary<string, string> sqls)
		{
			sqls = ReplaceSqlInPreviewQueries(sqls);
			return await Portal.GetTablesAsync(sqls);
		}

		/// <summary>
		/// Builds a new dictionary and keeps the same keys. Each value becomes the DECLARE block,
		/// then a newline, then the query after ReplaceSQL with SQL-conform output and unresolved
		/// placeholders raised as exceptions. For example, {"a": "SELECT 1"} becomes four DECLARE
		/// lines followed by the replaced "SELECT 1".
		/// </summary>
		private IDictionary<string, string> ReplaceSqlInPreviewQueries(IDictionary<string, string> sqls)
		{
			string contxtVariables = GetContextValiables();

			sqls = sqls.ToDictionary(
				i => i.Key,
				i => string.Join(Environment.NewLine, contxtVariables, ReplaceSQL(i.Value, true, null, true))
			);
			return sqls;
		}

		public string GetTemplateLayoutSource(Nortavex.Previews.Models.ViewTemplateInfo viewTemplate)
		{
			return dataProvider.GetTemplateLayoutSource(viewTemplate);
		}

		public Task OnAfterReadAction(Nortavex.ObjectModel.ItemUniqueId item)
		{
			return dataProvider.OnAfterReadAction(item);
		}

		public Task OnAfterUpdateContent(Nortavex.ObjectModel.ItemUniqueId item, string previewName)
		{
			return dataProvider.OnAfterUpdateContent(item, previewName);
		}

		public void PrintDocument(long id)
		{
			dataProvider.PrintDocument(id);
		}

		public void SaveDocumentAsCopy(long id)
		{
			dataProvider.SaveDocumentAsCopy(id);
		}

		public void SaveFileAsDocument(long id)
		{
			dataProvider.SaveFileAsDocument(id);
		}

		public void ShowICalImportWizard(long id)
		{
			dataProvider.ShowICalImportWizard(id);
		}

		private string GetContextValiables()
		{
			// The numeric values are interpolated directly. The language is wrapped in quotes with
			// any single quote doubled, so "d'x" becomes 'd''x'. A null language gives ''.
			// @selectedItemId follows SetSelectedItem, so set the item before running queries.
			string[] contxtVariables = new string[] { $"DECLARE @selectedItemId BIGINT = {SelectedItem.Id};",
				$"DECLARE @currentUserId BIGINT = {Portal.User.ID};",
				$"DECLARE @isAdmin BIT = {(Portal.User.IsAdmin ? 1 : 0)};",
				$@"DECLARE @currentLanguage varchar(2) = '{Portal.User.CurrentLanguage?.Replace("'", "''")}';"
			};
			return string.Join(Environment.NewLine, contxtVariables);
		}

		/// <summary>
		/// Delegates to the wrapped provider. ReplaceSqlInPreviewQueries calls this with SQLConform
		/// and UnresolvedAsException both true.
		/// </summary>
		public string ReplaceSQL(string s1, bool SQLConform = false, System.Collections.IDictionary FirstPlaceReplacements = null, bool UnresolvedAsException = false)
		{
			return dataProvider.ReplaceSQL(s1, SQLConform, FirstPlaceReplacements, UnresolvedAsException);
		}

		public object[] GetSQLValues(params string[] Statements)
		{
			return dataProvider.GetSQLValues(Statements);
		}
		#endregion

		#region IControlDataProvider Stub
		/// <summary>
		/// The only member in this region that forwards to the wrapped provider. Every other member
		/// here throws NotSupportedException.
		/// </summary>
		public bool ProvidesItemData(long id)
		{
			return dataProvider.ProvidesItemData(id);
		}

		/// <summary>
		/// Form display is not available through this wrapper, so the call throws.
		/// </summary>
		public void ShowForm(bool restHidden)
		{
			throw new NotSupportedException();
		}

		public void InvokeAction(string key)
		{
			throw new NotSupportedException();
		}

		public void UpdateStatusBar(OblaTec.BW2Browser.Forms.FormHost host)
		{
			throw new NotSupportedException();
		}

		public void OnHide()
		{
			throw new NotSupportedException();
		}



		public void WriteUserSettings()
		{
			throw new NotSupportedException();
		}

		public bool Close()
		{
			throw new NotSupportedException();
		}

		public void Hide()
		{
			throw new NotSupportedException();
		}

		public bool IconExists(string name)
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// Object actions are not exposed here, so callers get NotSupportedException.
		/// </summary>
		public IReadOnlyList<OblaTec.BW2Browser.Infos.ActionInfo> GetObjectActions()
		{
			throw new NotSupportedException();
		}

		public bool TryGetValueForSetPropertyValueAction(string propName, ref Object value, bool existRestriction)
		{
			throw new NotSupportedException();
		}

		public void OnMenuItemClickInternal(OblaTec.BW2Browser.Tools.MenuItem sender, System.Windows.Forms.MouseButtons Button)
		{
			throw new NotSupportedException();
		}

		public bool OnInvokeActionSetPropertyValue(string propName, object value)
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// Saving is not supported on a preview data provider, so the call throws.
		/// </summary>
		public Task Save()
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// Relation changes are not supported by this wrapper and throw.
		/// </summary>
		public Task OnAddRelationAction(string relationObjectGuid, long[] values)
		{
			throw new NotSupportedException();
		}

		public Task OnRemoveRelationAction(string relationObjectGuid, long[] values)
		{
			throw new NotSupportedException();
		}

		public long[] GetValueForManageRelationAction(string relationObjectGuid, IEnumerable<Nortavex.ObjectModel.ItemUniqueId> ownerKeys)
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// No interactive services are resolved here, whatever type is requested.
		/// </summary>
		public TInteractive GetInteractive<TInteractive>()
			where TInteractive : OblaTec.BW2Browser.IInteractive
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// Drop-down forms cannot be created through this wrapper, so the call throws.
		/// </summary>
		public OblaTec.BW2Browser.Tools.DropDownForm CreateDropDownForm(string controlName, OblaTec.BW2Browser.Tools.DropDown dropDown)
		{
			throw new NotSupportedException();
		}

		#endregion
	}




}
