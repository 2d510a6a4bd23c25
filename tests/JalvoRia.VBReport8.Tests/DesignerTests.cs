/*
 * Drives the cell editor form, on a one-table DataSet, through its visible controls. Toolbar items
 * and panel buttons are found by their text and clicked, properties are set through the property
 * grid's items, and label edits and drops are fed to the tree as the user interface would feed
 * them. Each test asserts on the tree's node texts and on the CellInfo each node keeps in Tag.
 * Drops go through ExcelData, and the Drop helper pumps pending messages until the expected nodes
 * appear.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using JalvoRia.VBReport8.Design;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
	/// <summary>
	/// The cell editor as CellEditor opens it (DesignerForm on a CellDesigner's Cells): editing the tree through its
	/// toolbar and property grid, and cells dropped on the tree as Excel drags them (examples/Designer/ExcelData.cs).
	/// </summary>
	public class DesignerTests : IDisposable
	{
		/// <summary>
		/// A new form for each test; the constructor shows it and Dispose disposes it.
		/// </summary>
		private readonly DesignerForm form = new DesignerForm();
		private readonly Cells cells = new Cells();
		private TreeView tree;

		public DesignerTests()
		{
			DataSet dataSet = new DataSet("売上");
			dataSet.Tables.Add("明細").Columns.Add("商品名");
			// Cells gets its DataSource before it is handed to the form.
			cells.DataSource = dataSet;
			form.Cells = cells;
			form.Show();
			// The tree is found once; the section test swaps form.Cells and keeps using this same
			// TreeView.
			tree = Find<TreeView>(form);
		}

		public void Dispose()
		{
			form.Dispose();
		}

		/// <summary>
		/// Depth-first search: each child is tested before its own descendants, and the first match
		/// in control order wins. Returns null when nothing matches.
		/// </summary>
		private static T Find<T>(Control control) where T : Control
		{
			foreach (Control child in control.Controls)
			{
				T found = child as T ?? Find<T>(child);
				if (found != null)
					return found;
			}
			return null;
		}

		private void Click(string text)
		{
			// Only the tool strip inside the split container's first panel is searched, and First
			// throws if no item has the text.
			Find<ToolStrip>(Find<SplitContainer>(form).Panel1).Items.Cast<ToolStripItem>().First(item => item.Text == text).PerformClick();
		}

		private void Button(string text)
		{
			// Buttons are looked for only on the first Panel placed directly on the form.
			form.Controls.OfType<Panel>().First().Controls.OfType<Button>().First(button => button.Text == text).PerformClick();
		}

		/// <summary>
		/// Sets a property of the selected node by its label through the grid's own item, as a user's edit does (Mono's
		/// grid then raises its change with the new value as OldValue).
		/// </summary>
		private void Set(string label, object value)
		{
			PropertyGrid grid = Find<PropertyGrid>(form);
			// Refresh makes the grid show the properties of the node now selected on the tree
			// before its items are searched.
			grid.Refresh();
			GridItem root = grid.SelectedGridItem;
			// Climbs to the root so the search covers every category, not only the branch of the
			// selected item.
			while (root.Parent != null)
				root = root.Parent;
			Func<GridItem, GridItem> find = null;
			// Recursive: an item whose label matches is returned; otherwise the first match among
			// its children is returned, searched depth-first.
			find = item => item.Label == label ? item : item.GridItems.Cast<GridItem>().Select(find).FirstOrDefault(found => found != null);
			GridItem target = find(root);
			// SetValue is looked up by name on the item's runtime type and called through
			// reflection.
			target.GetType().GetMethod("SetValue").Invoke(target, new object[] { value, null });
		}

		private string[] Items(TreeNode node)
		{
			return node.Nodes.Cast<TreeNode>().Select(child => child.Text).ToArray();
		}

		[Fact]
		public void DesignIsEditedUndoneAndSavedThroughTheEditor()
		{
			TreeNode sheet = tree.Nodes[0].Nodes[0];
			// A new Cells starts with one book node and one sheet node that carry default names.
			Assert.Equal(new[] { "新しいブック", "新しいシート" }, new[] { tree.Nodes[0].Text, sheet.Text });
			tree.SelectedNode = sheet;
			Click("子に追加");
			Click("子に追加");
			tree.SelectedNode = sheet.Nodes[0];
			Set("ID", "customer");
			// The values -1 and 0 do not take effect: the assertions below find the row still at 2
			// and the interval at 1.
			Set("開始行番号", 2);
			Set("開始行番号", -1);
			Set("繰返し間隔", 0);
			Assert.Equal("customer", sheet.Nodes[0].Text);
			CellInfo customer = (CellInfo)sheet.Nodes[0].Tag;
			Assert.Equal(2, customer.CellPosition.StartRowIndex);
			Assert.Equal(1, customer.RepeatInfo.RepeatLength);
			// Moving customer down swaps the two children. Undo then steps back through the delete
			// first and the move second.
			Click("下に移動");
			Assert.Equal(new[] { "新しい項目", "customer" }, Items(sheet));
			tree.SelectedNode = sheet.Nodes[0];
			Click("項目を削除");
			Assert.Equal(new[] { "customer" }, Items(sheet));
			Button("元に戻す");
			Assert.Equal(new[] { "新しい項目", "customer" }, Items(sheet));
			Button("元に戻す");
			Assert.Equal(new[] { "customer", "新しい項目" }, Items(sheet));
			// Redoing twice replays the move and the delete before the form is closed with OK.
			Button("やり直し");
			Button("やり直し");
			Button("OK");

			Assert.Equal(DialogResult.OK, form.DialogResult);
			// OK closes the form and clears IsShow.
			Assert.False(form.IsShow);
		}

		[Fact]
		public void RenameIsUndoneAndRedone()
		{
			TreeNode sheet = tree.Nodes[0].Nodes[0];
			tree.SelectedNode = sheet;
			Click("子に追加");
			tree.SelectedNode = sheet.Nodes[0];
			// Calls the protected OnAfterLabelEdit directly, as finishing an in-place edit would,
			// with the new label "total".
			typeof(TreeView).GetMethod("OnAfterLabelEdit", BindingFlags.NonPublic | BindingFlags.Instance)
				.Invoke(tree, new object[] { new NodeLabelEditEventArgs(sheet.Nodes[0], "total") });
			Button("元に戻す");
			Assert.Equal(new[] { "新しい項目" }, Items(sheet));
			Button("やり直し");
			Assert.Equal(new[] { "total" }, Items(sheet));
			// Redo restores both the node text and the CellInfo's ID.
			Assert.Equal("total", ((CellInfo)sheet.Nodes[0].Tag).ID);
		}

		[Fact]
		public void SectionAddedAgainTakesTheRowsOfANewSectionReport()
		{
			// Replacing Cells rebuilds the tree for a section report, and node index 2 under the
			// sheet is its footer.
			form.Cells = new Cells { ReportType = ReportType.SectionReport, DataSource = cells.DataSource };
			TreeNode sheet = tree.Nodes[0].Nodes[0];
			tree.SelectedNode = sheet.Nodes[2];
			Click("項目を削除");
			tree.SelectedNode = sheet;
			// Adding a child to the sheet after the footer is gone puts a new footer back at index
			// 2, with rows 2 to 2 as in a fresh section report.
			Click("子に追加");
			CellInfo footer = (CellInfo)sheet.Nodes[2].Tag;
			Assert.Equal("レポートフッタ", footer.ID);
			Assert.Equal(new[] { 2, 2 }, new[] { footer.CellPosition.StartRowIndex, footer.CellPosition.EndRowIndex });
		}

		private void Drop(ExcelData data, TreeNode node, int keyState, int count)
		{
			data.DropOn(tree, node, keyState);
			// Pumps messages for at most 200 × 10 ms, about two seconds, and stops once the node
			// has count children. A timeout is left for the test's assertions to catch.
			for (int i = 0; i < 200 && node.Nodes.Count < count; i++)
			{
				Application.DoEvents();
				Thread.Sleep(10);
			}
		}

		[Fact]
		public void CellsDroppedFromExcelBecomeNodes()
		{
			string file = Path.Combine(Path.GetTempPath(), "請求書.xls");
			TreeNode sheet = tree.Nodes[0].Nodes[0];
			// A strip whose four cells are merged: one item, one child. The Link format cannot carry the
			// Japanese sheet name in this code page; the Hyperlink format does.
			ExcelData strip = new ExcelData(file, "見積", "R1C1:R1C4", new[,] { { "見積書", "", "", "" } }, new[] { 0, 0, 1, 4 });
			string link = Encoding.GetEncoding(0).GetString(((MemoryStream)strip.GetData("Link")).ToArray());
			strip.SetData("Link", Encoding.ASCII.GetBytes(link));
			// KeyState 1 is the left mouse button alone. The book and sheet nodes take the file
			// name without its extension and the sheet name.
			Drop(strip, sheet, 1, 1);
			Assert.Equal(new[] { "請求書", "見積" }, new[] { tree.Nodes[0].Text, sheet.Text });
			CellInfo range = (CellInfo)sheet.Nodes[0].Tag;
			// The merged strip becomes one range node, A1:D1 (columns 0 to 3), with a single child
			// at A1.
			Assert.Equal("A1:D1", range.ID);
			Assert.Equal(new[] { 0, 3 }, new[] { range.CellPosition.StartColumnIndex, range.CellPosition.EndColumnIndex });
			Assert.Equal(new[] { "A1" }, range.CellInfoes.Select(info => info.ID));

			// With Shift held the cells whose text starts with ** become variables at their own place.
			string[,] texts = { { "見積書", "", "" }, { "", "", "" }, { "宛先", "**customer", "" }, { "", "", "**date" } };
			// 4 | 1 adds Shift to the left button. A count of 3 waits for the earlier range node
			// plus the two variables.
			Drop(new ExcelData(file, "見積", "R1C1:R4C3", texts), sheet, 4 | 1, 3);
			CellInfo[] variables = sheet.Nodes.Cast<TreeNode>().Skip(1).Select(node => (CellInfo)node.Tag).ToArray();
			Assert.Equal(new[] { "**customer", "**date" }, variables.Select(info => info.ID));
			// Rows and columns are zero-based: **customer is texts[2,1] (B3) and **date is
			// texts[3,2] (C4).
			Assert.Equal(new[] { 2, 1, 3, 2 }, variables.SelectMany(info => new[] { info.CellPosition.StartRowIndex, info.CellPosition.StartColumnIndex }));
			Assert.Equal(CellType.ID, variables[0].CellType);
		}

		private static string[] Children(TreeNode node)
		{
			// Returns the IDs of the children of the first node under the given node, which is the
			// range node a drop creates.
			return ((CellInfo)node.Nodes[0].Tag).CellInfoes.Select(info => info.ID).ToArray();
		}

		[Fact]
		public void StripMergedOverTenColumnsGivesOneChildForTheMerge()
		{
			TreeNode sheet = tree.Nodes[0].Nodes[0];
			string[,] texts = new string[1, 12];
			for (int c = 0; c < 12; c++)
				texts[0, c] = c == 0 ? "見積書" : "";
			Drop(new ExcelData(Path.Combine(Path.GetTempPath(), "wide.xls"), "Sheet1", "R1C1:R1C12", texts, new[] { 0, 0, 1, 10 }), sheet, 1, 1);
			// Twelve columns with A1 merged over ten: A1 stands for A1:J1, then K1 and L1 each
			// give a child, so 12 - 10 + 1 = 3.
			Assert.Equal(new[] { "A1", "K1", "L1" }, Children(sheet));
		}

		[Fact]
		public void MergeInALaterRowIsPlacedAfterTheCellsCoveredFromAbove()
		{
			TreeNode sheet = tree.Nodes[0].Nodes[0];
			// The drop shows a RepeatTypeDialog. This timer checks every 100 ms for a visible one,
			// answers it with the "個別設定" option and its accept button, and disposes itself so it
			// answers only once.
			System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 };
			timer.Tick += delegate
			{
				Form dialog = Application.OpenForms.OfType<RepeatTypeDialog>().FirstOrDefault(f => f.Visible);
				if (dialog == null)
					return;
				timer.Dispose();
				dialog.Controls.OfType<RadioButton>().First(radio => radio.Text == "個別設定").Checked = true;
				((Button)dialog.AcceptButton).PerformClick();
			};
			timer.Start();
			string[,] texts = { { "品名", "数量", "" }, { "", "合計", "" } };
			Drop(new ExcelData(Path.Combine(Path.GetTempPath(), "block.xls"), "Sheet1", "R1C1:R2C3", texts, new[] { 0, 0, 2, 1 }, new[] { 1, 1, 1, 2 }), sheet, 1, 1);
			// A1 covers A2, so A2 gives no child; B2 is row 2's first child and comes after the
			// whole first row. C2 gives no child either.
			Assert.Equal(new[] { "A1", "B1", "C1", "B2" }, Children(sheet));
		}

		[Fact]
		public void VariableDropSkipsACellWithEmptyTextBeforeAFormula()
		{
			TreeNode sheet = tree.Nodes[0].Nodes[0];
			ExcelData data = new ExcelData(Path.Combine(Path.GetTempPath(), "vars.xls"), "Sheet1", "R1C1:R1C2", new[,] { { "", "**customer" } });
			// Replaces the SymbolicLink data: X1 has empty text and an IF formula, and X2 holds
			// **customer.
			data.SetData("SymbolicLink", Encoding.ASCII.GetBytes("ID;PWXL;N;E\r\nC;Y1;X1;K\"\";EIF(B1=\"\",\"\",B1)\r\nC;Y1;X2;K\"**customer\"\r\nE\r\n"));
			Drop(data, sheet, 4 | 1, 1);
			// Only the **customer cell becomes a node; the cell with empty text and a formula is
			// passed over.
			Assert.Equal(new[] { "**customer" }, Items(sheet));
		}
	}
}
