/*
 * Wraps a DevExpress TreeList behind ITreeView. The Control getter creates the tree lazily, and
 * again after disposal, running the init action, read-only setup and the style manager; several
 * other members need that tree and throw ArgumentNullException named view without it. The Model
 * setter swaps the data source and can refocus the same record through the locate function. Format
 * rules added here are tracked by name so layout save and restore keep them out of the stream and
 * put them back.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Data;
using DevExpress.XtraTreeList.Menu;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.StyleFormatConditions;
using Nortavex.Controls.Preview;
using Nortavex.Controls.Style;
using Nortavex.Utils;
using IViewControl = Nortavex.Controls.Preview.IViewControl<object>;

namespace Nortavex.Controls.ListOfItems.Tree
{
	/// <summary>Представление дерева</summary>
	internal class TreeView: ITreeView
	{
		public TreeView(IViewStyleManager<DevExpress.XtraTreeList.TreeList> viewStyleManager)
		{
			this.viewStyleManager = viewStyleManager;
		}
		
		/// <summary>
		/// The stored action runs each time Control creates a tree, so setting it here applies to
		/// every recreation.
		/// </summary>
		public void Init(OblaTec.BW2Browser.Skin.ISkin skin, Color backColor,  Action initAction)
		{
			viewStyleManager.Init(skin, backColor);

			this.initAction = initAction;
		}

		/// <summary>Управляющий контрол представления</summary>
		public Control Control
		{
			get 
			{
				// A recreated tree gets only the init action, InitView and the style; columns,
				// handlers and rules added to a disposed tree are not carried over.
				if (view == null || view.IsDisposed)
				{
					view = new DevExpress.XtraTreeList.TreeList();
					initAction?.Invoke();
					InitView();
					viewStyleManager.ApplyStyle(view);
				}

				return view;
			}
		}

		/// <summary>Модель данных представления</summary>
		public object Model
		{
			get { return view.DataSource;}
			set
			{
				if (view == null) 
				{ 
					throw new ArgumentNullException("view"); 
				}

				// The focused record is read before the data source changes, because the rebind
				// replaces the nodes.
				var focusedRow = view.GetDataRecordByNode(view.FocusedNode);

				view.DataSource = value;

				if (locateFunc != null)
				{
					// The locate function maps the old record to its counterpart in the new data;
					// a null result leaves focus to the tree.
					focusedRow = locateFunc(focusedRow);

					if (focusedRow == null)
					{
						return;
					}

					// Records are compared by reference, so the function must return the very
					// object the new source holds; with no match the null node is assigned.
					var node = view.FindNode(i => view.GetDataRecordByNode(i) == focusedRow);

					view.FocusedNode = node;
				}
			}
		}
		
		/// <summary>добавить информацию о колонке</summary>
		public void AddColumn(AddColumnInfo info)
		{	
			if (view == null)
			{
				throw new ArgumentNullException("view");
			}
			
			if (info == null)
			{
				throw new ArgumentNullException("info");
			}
			
			var column = view.Columns.AddField(info.FieldName);

			// A missing caption text becomes a single space.
			column.Caption = info.Caption?.Text ?? " ";

			if (info.Caption?.Image != null)
			{
				column.ImageOptions.Image = info.Caption.Image;
			}

			column.Visible = !info.IsHidden;
			column.Width = info.Width ?? column.Width;
			column.MinWidth = info.MinWidth ?? column.MinWidth;
			column.MaxWidth = info.MaxWidth ?? column.MaxWidth;

			if (!info.FontStyleName.IsEmpty())
			{
				column.AppearanceCell.Font = 
					new Font(column.AppearanceCell.Font, info.FontStyleName.Parse<FontStyle>());
			}

			var repositoryItem = DisplayTypeHelper.GetRepositoryItem(info.DisplayType);
			if (repositoryItem != null)
			{
				view.RepositoryItems.Add(repositoryItem);
				column.ColumnEdit = repositoryItem;
			}

			if (info.DisplayFormat != null)
			{
				var format = new FormatInfo();
				format.FormatType = info.DisplayFormat.FormatTypeName.Parse<FormatType>();
				format.FormatString = info.DisplayFormat.FormatString;
				column.Format.Assign(format);
			}

			if (info.CustomUnboundColumnDataFunc != null)
			{
				// An unbound column keeps its source field in FieldNameSort and gets a synthetic
				// name, e.g. absolute index 3 gives UnboundType3; click handlers later match it by
				// FieldNameSort.
				column.FieldNameSort = column.FieldName;
				column.SortMode = ColumnSortMode.DisplayText;
				column.FieldName = string.Format("{0}{1}", DestinationUnboundFieldNamePrefix, column.AbsoluteIndex);
				column.UnboundType = UnboundColumnType.String;
				// Each unbound column adds its own handler, which ignores other columns and fills
				// the cell from the row through the supplied function.
				view.CustomUnboundColumnData += 
					(s, e) => 
					{
						if (e.Column != column) 
						{
							return;
						}
						
						e.Value = info.CustomUnboundColumnDataFunc.Invoke(e.Row);
					};
			}
		}
		
		/// <summary>Инициализировать функцию позиционирования строки в таблице</summary>
		public void InitLocateFunc(Func<object, object> func)
		{
			locateFunc = func;
		}

		/// <summary>Установить работу как дерева</summary>
		public void SetTreeFields(string keyFieldName, string parentFieldName)
		{
			if (view == null)
			{
				throw new ArgumentNullException("view");
			}
			
			view.KeyFieldName = keyFieldName;
			view.ParentFieldName = parentFieldName;
		}
		
		/// <summary>Установить обработчик события по нажатию на ячейку</summary>
		public void AddRowCellClickAction(string fieldName, Action<MouseButtons, int, DataRow> action)
		{
			if (view == null) 
			{ 
				throw new ArgumentNullException("view"); 
			}
			if (action == null) 
			{ 
				throw new ArgumentNullException("action"); 
			}
			
			// Each call adds another MouseDown handler; it fires for any button pressed over a
			// data cell and passes the click count, so double clicks can be told apart.
			view.MouseDown +=
				(s, e) =>
				{
					var info = view.CalcHitInfo(new Point(e.X, e.Y));

					if (info.HitInfoType != HitInfoType.Cell || 
											info.Column == null ||
											info.Node == null)
					{
						return;
					}

					// An empty field name matches every column; otherwise the source field from
					// FieldNameSort is compared, falling back to FieldName when that is empty.
					if (!fieldName.IsEmpty())
					{
						var sourceFieldName = GetUnboundColumnFieldName(info.Column);

						if (sourceFieldName.IsEmpty())
						{
							sourceFieldName = info.Column.FieldName;
						}

						if (sourceFieldName != fieldName)
						{
							return;
						}
					}

					var row = view.GetDataRow(info.Node.Id);

					action(e.Button, e.Clicks, row);
				};
		}
		
		/// <summary>Добавить правило форматирования</summary>
		public void AddFormatRule(AddFormatRuleInfo info)
		{
			if (view == null) 
			{ 
				throw new ArgumentNullException("view"); 
			}
			if (info == null) 
			{ 
				throw new ArgumentNullException("info"); 
			}

			var rule = new TreeListFormatRule();
			// The running count makes the suffix, e.g. with two rules already added the next ends
			// in -3; the stored name lets layout save and restore find the rule.
			rule.Name =string.Format("{0}-{1}-{2}", info.FieldName, info.PredefinedName,  formatRulesNames.Count + 1);
			formatRulesNames.Add(rule.Name);
			rule.Column = view.Columns[info.FieldName];			
			rule.ApplyToRow = info.ApplyToRow;
			
			var condition = new FormatConditionRuleExpression();
			condition.PredefinedName = info.PredefinedName;
			condition.Expression = info.Expression;
			
			rule.Rule = condition;
			
			view.FormatRules.Add(rule);
		}
		
		/// <summary>Установить обработчик события по раскрытию или скрытию всего дерева целиком</summary>
		public void AddExpandCollapseAction(
			string expandCaption, Image expandImage, string collapseCaption, Image collapseImage)
		{
			if (view == null)
			{
				throw new ArgumentNullException("view");
			}

			view.PopupMenuShowing +=
				(s, e) =>
				{
					// Items go only into the column menu of the first column; other menus, and
					// menus without a column, are left alone.
					if ((e.Menu as TreeListColumnMenu)?.Column?.AbsoluteIndex != 0)
					{
						return;
					}
					
					e.Menu.Items.Add(new DXMenuItem(
						expandCaption, (b, a) => view.ExpandAll(), expandImage) {BeginGroup = true});
						
					e.Menu.Items.Add(new DXMenuItem(collapseCaption, (b, a) => view.CollapseAll(), collapseImage));
				};
		}

		/// <summary>Инициализировать представление</summary>
		private void InitView()
		{
			// The tree is read-only, keeps set column widths instead of fitting them, and does not
			// toggle nodes on double click.
			view.OptionsBehavior.Editable = false;
			view.OptionsBehavior.ReadOnly = true;
			view.OptionsView.AutoWidth = false;

			view.OptionsBehavior.AllowExpandOnDblClick = false;
		}

		/// <summary>
		/// Попробовать восстановить последний слепок параметров представления 
		/// </summary>
		public bool TryRestoreLayoutFromStream(Stream stream)
		{
			using (var stateStream = new MemoryStream())
			{
				// The current layout is saved first so it can be put back if the new one fails to
				// load.
				view.SaveLayoutToStream(stateStream);

				try
				{
					// Tracked rules are collected before the restore; afterwards every rule,
					// including any from the stream, is cleared and only these are added back.
					var formatRulesCopy = new List<TreeListFormatRule>();
					if (!formatRulesNames.IsEmpty())
					{
						foreach (var formatRulesName in formatRulesNames)
						{
							var rule = view.FormatRules[formatRulesName];
							if (rule != null) 
							{
								formatRulesCopy.Add(rule);
							}	
						}
					}
				
					view.RestoreLayoutFromStream(stream);

					view.FormatRules.Clear();

					if (!formatRulesCopy.IsEmpty()) 
					{
						view.FormatRules.AddRange(formatRulesCopy);
					}
				
					return true;
				}
				catch (Exception)
				{
					// On any failure the snapshot is rewound and reloaded, and false is returned.
					stateStream.Position = 0;
					view.RestoreLayoutFromStream(stateStream);
	
					return false;
				}
			}
		}
		
		/// <summary>Сохранить слепок параметров представления</summary>
		public void SaveLayoutToStream(Stream stream)
		{
			if (view == null)
			{
				return;
			}
				
			var formatRulesCopy = new List<TreeListFormatRule>();
			if (!formatRulesNames.IsEmpty())
			{
				foreach (var formatRulesName in formatRulesNames)
				{
					var rule = view.FormatRules[formatRulesName];
					if (rule != null) 
					{
						formatRulesCopy.Add(rule);
					}	
				}
			}
				
			// Rules are removed only while saving, so the stream never holds them, then the same
			// rule objects are added back.
			view.FormatRules.Clear();

			view.SaveLayoutToStream(stream);

			if (!formatRulesCopy.IsEmpty()) 
			{
				view.FormatRules.AddRange(formatRulesCopy);
			}
		}

		/// <summary>Получить название колонки, откуда данные прилетают</summary>
		private string GetUnboundColumnFieldName(TreeListColumn column)
		{
			if (column == null)
			{
				throw new ArgumentNullException("column");
			}

			// Object-typed unbound columns yield an empty name; AddColumn makes String columns,
			// whose FieldNameSort holds the source field.
			if (column.UnboundType == UnboundColumnType.Object)
			{
				return string.Empty;
			}

			return column.FieldNameSort;
		}

		/// <summary>Обновить</summary>
		public void Refresh()
		{
			view.Refresh();
		}

		private const string DestinationUnboundFieldNamePrefix = "UnboundType";

		private readonly	IViewStyleManager<DevExpress.XtraTreeList.TreeList> viewStyleManager;

		/// <summary>
		/// Names of rules added by AddFormatRule; the set outlives tree recreation and is never
		/// cleared.
		/// </summary>
		private readonly	HashSet<string>		formatRulesNames = new HashSet<string>();

		private	Action				initAction;
		private TreeList			view;
		
		private Func<object, object> locateFunc;
	}
}
