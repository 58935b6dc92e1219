/*
 * Builds the list-of-items grid and tree views with do-nothing style, context and resource stubs.
 * It checks that rows and an unbound computed column are shown, that multi-selection survives a
 * model swap by matching a key field, and that a tree nests rows by parent id and refocuses a row
 * through a locate function.
 */
using System;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.Style;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using Xunit;
using GridList = Nortavex.Controls.ListOfItems.Grid.GridView;
using XtraGridView = DevExpress.XtraGrid.Views.Grid.GridView;

namespace Nortavex.Controls.Tests
{
	public class ListOfItemsGridTests
	{
		[Fact]
		public void Grid_shows_the_rows_of_its_table_and_an_unbound_column_from_its_function()
		{
			var list = CreateList();
			list.Model = Table((1, "Alpha"), (2, "Beta"));

			var view = list.View;
			Assert.Equal(2, view.RowCount);
			Assert.Equal("Beta", view.GetRowCellDisplayText(1, view.Columns["Name"]));
			// The unbound column shares the field name Name with a bound column and is told apart
			// by its sort and group field name.
			var unbound = view.Columns.Single(c => c.FieldNameSortGroup == "Name");
			// Its function upper-cases the row's Name, so row 0 shows ALPHA.
			Assert.Equal("ALPHA", view.GetRowCellDisplayText(0, unbound));
		}

		[Fact]
		public void Selected_rows_are_found_again_by_their_key_when_the_model_is_replaced()
		{
			var list = CreateList();
			list.SetMultiSelection(true);
			list.SetRowKeyFieldName("Id");
			list.Model = Table((1, "Alpha"), (2, "Beta"), (3, "Gamma"));
			// Rows 1 and 2 hold ids 2 and 3.
			list.View.SelectRow(1);
			list.View.SelectRow(2);

			// In the new table id 3 is at row 0 and id 2 at row 2, so the selection can follow
			// only the Id key, not the row positions.
			list.Model = Table((3, "Gamma"), (4, "Delta"), (2, "Beta"));

			var selected = list.GetSelected().Cast<DataRowView>().Select(r => (int)r["Id"]).OrderBy(i => i);
			Assert.Equal(new[] { 2, 3 }, selected);
		}

		[Fact]
		public void Tree_nests_rows_under_their_parents_and_refocuses_the_located_row_of_a_new_model()
		{
			var tree = new Nortavex.Controls.ListOfItems.Tree.TreeView(new PlainTreeStyle());
			tree.Init(null, Color.White, () =>
			{
				// Each row's ParentId points to its parent's Id; the row with no parent is the
				// root node.
				tree.SetTreeFields("Id", "ParentId");
				tree.AddColumn(new AddColumnInfo { FieldName = "Name" });
			});
			var control = (DevExpress.XtraTreeList.TreeList)tree.Control;
			new Form().Controls.Add(control);
			tree.Model = Folders((1, null, "Root"), (2, 1, "Child"), (3, 1, "Other"));
			Assert.Equal(new[] { "Child", "Other" }, control.Nodes.Single().Nodes.Select(n => n.GetDisplayText("Name")));

			control.FocusedNode = control.FindNodeByFieldValue("Id", 3);
			var next = Folders((3, 1, "Other"), (1, null, "Root"));
			// The locate function maps the old focused row to the row of the new table with the
			// same Id. The focused node is expected to follow it, even though it moved from the
			// third row to the first.
			tree.InitLocateFunc(old => next.DefaultView.Cast<DataRowView>().FirstOrDefault(r => Equals(r["Id"], ((DataRowView)old)["Id"])));
			tree.Model = next;

			Assert.Equal(3, control.FocusedNode.GetValue("Id"));
		}

		private static DataTable Folders(params (int Id, int? ParentId, string Name)[] rows)
		{
			var table = new DataTable();
			table.Columns.Add("Id", typeof(int));
			table.Columns.Add("ParentId", typeof(int));
			table.Columns.Add("Name", typeof(string));
			foreach (var row in rows)
			{
				// A missing parent is stored as DBNull, which marks the root.
				table.Rows.Add(row.Id, (object)row.ParentId ?? DBNull.Value, row.Name);
			}

			return table;
		}

		private static GridList CreateList()
		{
			// No skin is passed to Init and the three columns are added in its callback; the last
			// column reuses Name but shows an upper-cased copy.
			var list = new GridList(new PlainStyle(), new Context(), new Resources(), null);
			list.Init(null, Color.White, () =>
			{
				list.AddColumn(new AddColumnInfo { FieldName = "Id" });
				list.AddColumn(new AddColumnInfo { FieldName = "Name" });
				list.AddColumn(new AddColumnInfo { FieldName = "Name", CustomUnboundColumnDataFunc = row => ((string)((DataRowView)row)["Name"]).ToUpperInvariant() });
			});
			var form = new Form();
			form.Controls.Add(list.Control);
			return list;
		}

		private static DataTable Table(params (int Id, string Name)[] rows)
		{
			var table = new DataTable();
			table.Columns.Add("Id", typeof(int));
			table.Columns.Add("Name", typeof(string));
			foreach (var row in rows)
			{
				table.Rows.Add(row.Id, row.Name);
			}

			return table;
		}

		/// <summary>
		/// Style managers that leave the views as they are.
		/// </summary>
		private sealed class PlainStyle : IViewStyleManager<XtraGridView>
		{
			public void ApplyStyle(XtraGridView view)
			{
			}

			public void Init(ISkin skin, Color backColor)
			{
			}
		}

		private sealed class PlainTreeStyle : IViewStyleManager<DevExpress.XtraTreeList.TreeList>
		{
			public void ApplyStyle(DevExpress.XtraTreeList.TreeList view)
			{
			}

			public void Init(ISkin skin, Color backColor)
			{
			}
		}

		/// <summary>
		/// Returns each key as its own text and no pictures.
		/// </summary>
		private sealed class Resources : IResourceManager
		{
			public string GetLocalizableText(string key) => key;

			public Image SelectDocumentPicture(IInteractive interactive) => null;

			public Image GetPicture(string key, Size size) => null;
		}

		/// <summary>
		/// Every action is ignored, and the async members return completed tasks without running
		/// the action.
		/// </summary>
		private sealed class Context : IInteractiveContext
		{
			public void PlaySoundFile(string soundFileName)
			{
			}

			public void SetComponent(object component)
			{
			}

			public void HideMenu()
			{
			}

			public void CloseMainForm()
			{
			}

			public Task ExecuteAsInteractiveAsync<TInteractive>(Func<TInteractive, Task> action) where TInteractive : IInteractive => Task.CompletedTask;

			public Task ExecuteAsInteractiveAsync(Func<IInteractive, Task> action) => Task.CompletedTask;

			public void ExecuteAsInteractive<TInteractive>(Action<TInteractive> action) where TInteractive : IInteractive
			{
			}

			public void ExecuteAsInteractive(Action<IInteractive> action)
			{
			}

			public void OpenHyperlink(string uri)
			{
			}

			public void Dispose()
			{
			}
		}
	}
}
