using System;
using System.Data;
using System.Drawing;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Design;
using JalvoRia.VBReport8.Xls;

// The caller's part for the designer (007): a window with a CellDesigner on a DataSet this example builds (売上:
// table 明細 with 番号, 商品名, 数量, 単価, 日付, 60 rows), shown in a PropertyGrid as a form designer shows a
// component. "..." on Cells opens the cell editor as the designer does (CellEditor, DesignerForm).
//   design <template.xls> <design-file> [section]  the window; "保存" saves the design to the file and reads it back
//   show <design-file>                             reads a design back and prints its tree
//   run <template.xls> grid|section|nodata <out.xls> [design-file]  builds a design in code and runs it (CellReport.Run)
// Under the grid, a range of the template (as "Invoice!A1:D4") is dragged out as Excel would drag it: a data object
// with Link, HTML Format (merged cells), Hyperlink and SymbolicLink. Drop it on a node of the editor's tree.
// "** を変数で" drops the same range with Shift held (the ** variables); Mono's drag and drop passes no key
// state, so that drop is handed to the tree as Windows hands it.
static class Program
{
	[STAThread]
	static int Main(string[] a)
	{
		switch (a.Length > 0 ? a[0] : "")
		{
			case "design": Application.Run(new DesignerWindow(a[1], a[2], a.Length > 3 && a[3] == "section")); return 0;
			case "show": Show(a[1]); return 0;
			case "run": return Run(a[1], a[2], a[3], a.Length > 4 ? a[4] : null);
			default:
				Console.Error.WriteLine("usage: design <template.xls> <design-file> [section] | show <design-file> | run ... (see Program.cs)");
				return 2;
		}
	}

	public static DataSet Sales()
	{
		DataSet dataSet = new DataSet("売上");
		DataTable table = dataSet.Tables.Add("明細");
		table.Columns.Add("番号", typeof(int));
		table.Columns.Add("商品名", typeof(string));
		table.Columns.Add("数量", typeof(int));
		table.Columns.Add("単価", typeof(double));
		table.Columns.Add("日付", typeof(DateTime));
		for (int i = 1; i <= 60; i++)
			table.Rows.Add(i, "商品 " + i, i % 7 + 1, 100 + i * 10.5, new DateTime(2024, 4, 1).AddDays(i));
		return dataSet;
	}

	/// <summary>
	/// Reads the design back three ways (Cells.LoadFile, CellDesigner.GetCellInfo(file) and (stream)) and prints it.
	/// </summary>
	static void Show(string file)
	{
		Cells cells = new Cells();
		cells.LoadFile(file);
		Console.WriteLine("Cells.LoadFile: {0}, data set {1}", cells.ReportType, cells.DataSetName);
		CellDesigner designer = new CellDesigner();
		designer.DataSource = Sales();
		Print(designer.GetCellInfo(file), "");
		using (FileStream stream = File.OpenRead(file))
			Console.WriteLine("GetCellInfo(stream): {0} items, data source {1}", Count(designer.GetCellInfo(stream)),
				designer.GetCellInfo().CellInfoes[0].CellValue.DataSource == designer.DataSource ? "set" : "missing");
	}

	static int Count(CellInfo info)
	{
		int count = 1;
		foreach (CellInfo child in info.CellInfoes)
			count += Count(child);
		return count;
	}

	/// <summary>
	/// Builds a design in code on the example's DataSet and runs it with CellReport.Run into out.xls: "grid" fills the
	/// Invoice sheet (3 rows a page, so 20 pages), "section" the List sheet (header, 25 details a page, footer),
	/// "nodata" the grid design on a designer without a DataSet (the code's error). With a design file the design is
	/// saved (Cells.SaveFile) and the one read back (CellDesigner.GetCellInfo(file)) runs.
	/// </summary>
	static int Run(string template, string kind, string output, string file)
	{
		CellDesigner designer = new CellDesigner();
		if (kind != "nodata")
			designer.DataSource = Sales();
		bool section = kind == "section";
		designer.Cells.ReportType = section ? ReportType.SectionReport : ReportType.SimpleGrid;
		CellInfo book = Item(section ? InfoKind.Page : InfoKind.ReportInfo, "report", "A1", "", DataType.String);
		book.CellValue.DataSource = designer.Cells.DataSource;
		CellInfo sheet = Item(InfoKind.RootCell, section ? "List" : "Invoice", "A1", "", DataType.String);
		sheet.SheetName = sheet.ID;
		book.CellInfoes.Add(sheet);
		if (section)
		{
			CellInfo header = Item(InfoKind.SectionHeaderCell, "レポートヘッダ", "A1:C3", "", DataType.String);
			header.CellInfoes.Add(Item(InfoKind.Cell, "B2", "B2", "明細.日付", DataType.DateTime));
			header.CellInfoes[0].Format = "yyyy/mm/dd";
			CellInfo detail = Item(InfoKind.Cell, "明細", "A4:C4", "", DataType.MultiCell);
			detail.CellInfoes.Add(Item(InfoKind.Cell, "A4", "A4", "明細.番号", DataType.Int));
			detail.CellInfoes.Add(Item(InfoKind.Cell, "B4", "B4", "明細.商品名", DataType.String));
			detail.CellInfoes.Add(Item(InfoKind.Cell, "C4", "C4", "明細.単価", DataType.Double));
			detail.CellInfoes[2].Format = "#,##0.00";
			CellInfo footer = Item(InfoKind.SectionFooterCell, "レポートフッタ", "A5:C5", "", DataType.String);
			footer.CellInfoes.Add(Item(InfoKind.Cell, "A5", "A5", "", DataType.FixedValue));
			footer.CellInfoes[0].CellValue.Comment = "以上";
			sheet.CellInfoes.AddRange(new[] { header, detail, footer });
		}
		else
		{
			CellInfo date = Item(InfoKind.Cell, "**date", "A1", "明細.日付", DataType.DateTime);
			date.CellType = CellType.ID;
			date.Format = "yyyy/mm/dd";
			date.FontInfo.Font = new Font("IPAGothic", 12, System.Drawing.FontStyle.Bold);
			CellInfo rows = Item(InfoKind.Cell, "A7:C7", "A7:C7", "", DataType.MultiCell);
			rows.RepeatInfo.RepeatType = RepeatType.Horizontaly;
			rows.RepeatInfo.RepeatTimes = 3;
			rows.BoxInfo.BorderStyle = JalvoRia.VBReport8.Design.BorderStyle.Thin;
			rows.PatternInfo.PatternStyle = PatternStyle.Pattern_Solid;
			rows.PatternInfo.FixedBackColor = xlColor.xlColorIndexAutomatic + 26;
			rows.CellInfoes.Add(Item(InfoKind.Cell, "A7", "A7", "明細.商品名", DataType.String));
			rows.CellInfoes.Add(Item(InfoKind.Cell, "B7", "B7", "数量", DataType.Int));
			rows.CellInfoes.Add(Item(InfoKind.Cell, "C7", "C7", "単価", DataType.Double));
			sheet.CellInfoes.AddRange(new[] { date, rows });
		}
		designer.Cells.BookInfo = book;
		if (file != null)
		{
			designer.Cells.SaveFile(file);
			book = designer.GetCellInfo(file);
			Console.WriteLine("saved and read back {0} ({1} items)", file, Count(book));
		}
		using CellReport report = new CellReport();
		report.RunReportStart += delegate { report.Section.MaxDetailCount = 25; Console.WriteLine("RunReportStart"); };
		report.RunPageStart += delegate { Console.WriteLine("RunPageStart"); };
		ErrorNo error = report.Run(book, template, sheet.SheetName, ExcelVersion.Ver2003, "1");
		Console.WriteLine("Run: {0} ({1}) {2}", error, (int)error, report.ErrorMessage);
		if (error != ErrorNo.OK)
			return 1;
		report.Report.SaveAs(output, ExcelVersion.Ver2003);
		Console.WriteLine("SaveAs {0}: {1}, pages {2}", output, report.ErrorNo, report.Page.TotalCount);
		return report.ErrorNo == ErrorNo.OK ? 0 : 1;
	}

	static CellInfo Item(int kind, string id, string position, string field, DataType dataType)
	{
		CellInfo info = new CellInfo();
		info.InfoKind = kind;
		info.ID = id;
		info.CellPosition = (JalvoRia.VBReport8.Design.CellPosition)new CellPositionConverter().ConvertFrom(position);
		info.CellValue.DisplayMember = field;
		info.CellValue.DataType = dataType;
		return info;
	}

	public static void Print(CellInfo info, string indent)
	{
		JalvoRia.VBReport8.Design.CellPosition p = info.CellPosition;
		Console.WriteLine("{0}{1} (kind {2}, sheet {3}) rows {4}-{5} cols {6}-{7} repeat {8} {9}x{10} {11} {12} font {13} lines {14}/{15} pattern {16}",
			indent, info.ID, info.InfoKind, info.SheetName, p.StartRowIndex, p.EndRowIndex, p.StartColumnIndex, p.EndColumnIndex,
			info.RepeatInfo.RepeatType, info.RepeatInfo.RepeatTimes, info.RepeatInfo.RepeatLength, info.CellValue.DataType,
			info.CellValue.DisplayMember, info.FontInfo.Font == null ? "-" : info.FontInfo.Font.Name + " " + info.FontInfo.Font.Size
			+ " " + info.FontInfo.FontStyle, info.LineTop.BorderStyle, info.LineBottom.BorderStyle, info.PatternInfo.PatternStyle);
		foreach (CellInfo child in info.CellInfoes)
			Print(child, indent + "  ");
	}
}

/// <summary>
/// The window of the example: the CellDesigner in a PropertyGrid, and the drag source of template cells.
/// </summary>
class DesignerWindow : Form
{
	private CellDesigner designer = new CellDesigner();
	private string template;
	private TextBox range = new TextBox();

	public DesignerWindow(string template, string file, bool section)
	{
		this.template = template;
		Text = "Designer example";
		StartPosition = FormStartPosition.Manual;
		Location = new Point(0, 0);
		ClientSize = new Size(420, 560);
		designer.DataSource = Program.Sales();
		if (File.Exists(file))
			designer.GetCellInfo(file);
		else if (section)
			designer.Cells.ReportType = ReportType.SectionReport;
		PropertyGrid grid = new PropertyGrid();
		grid.Dock = DockStyle.Fill;
		grid.SelectedObject = designer;
		Panel panel = new Panel();
		panel.Dock = DockStyle.Bottom;
		panel.Height = 70;
		range.Text = section ? "List!A1:C3" : "Invoice!A1:D4";
		range.SetBounds(8, 8, 150, 24);
		Label drag = new Label();
		drag.Text = "ここからドラッグ";
		drag.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
		drag.BackColor = Color.LightGreen;
		drag.SetBounds(166, 8, 120, 24);
		drag.MouseDown += delegate { DoDragDrop(Cut(), DragDropEffects.Copy | DragDropEffects.Link); };
		Button variables = new Button();
		variables.Text = "** を変数で";
		variables.SetBounds(96, 38, 118, 28);
		variables.Click += delegate { ShiftDrop(Cut()); };
		Button save = new Button();
		save.Text = "保存";
		save.SetBounds(8, 38, 80, 28);
		save.Click += delegate
		{
			designer.Cells.SaveFile(file);
			Console.WriteLine("saved " + file);
			Program.Print(designer.GetCellInfo(), "");
		};
		panel.Controls.AddRange(new Control[] { range, drag, variables, save });
		Controls.Add(grid);
		Controls.Add(panel);
	}

	/// <summary>
	/// The range named in the box ("Sheet!A1:D4", or "A1:D4" on the first sheet), with its texts and merged
	/// cells read from the template.
	/// </summary>
	private ExcelData Cut()
	{
		Match m = Regex.Match(range.Text, @"^(?:(.+)!)?([A-Z]+)(\d+)(?::([A-Z]+)(\d+))?$");
		int sx = Column(m.Groups[2].Value), sy = int.Parse(m.Groups[3].Value);
		int ex = m.Groups[4].Success ? Column(m.Groups[4].Value) : sx, ey = m.Groups[4].Success ? int.Parse(m.Groups[5].Value) : sy;
		XlsCore book = new XlsCore(800912677);
		book.ReadBook(template);
		string sheet = m.Groups[1].Success ? m.Groups[1].Value : book.SheetName2(0);
		book.SheetNo = book.SheetNo2(sheet);
		string[,] texts = new string[ey - sy + 1, ex - sx + 1];
		for (int y = sy; y <= ey; y++)
			for (int x = sx; x <= ex; x++)
				texts[y - sy, x - sx] = Convert.ToString(book.Pos(x - 1, y - 1).Value);
		Rectangle[] scope = book.GetMergeCellScope() ?? new Rectangle[0];
		int[][] merges = Array.ConvertAll(scope, r => new[] { r.Y - sy + 1, r.X - sx + 1, r.Height - r.Y + 1, r.Width - r.X + 1 });
		book.CloseBook(false);
		string r1c1 = "R" + sy + "C" + sx + (m.Groups[4].Success ? ":R" + ey + "C" + ex : "");
		return new ExcelData(Path.GetFullPath(template), sheet, r1c1, texts, merges);
	}

	private static int Column(string letters)
	{
		int column = 0;
		foreach (char c in letters)
			column = column * 26 + c - 'A' + 1;
		return column;
	}

	/// <summary>
	/// Drops the data on the selected node of the open editor's tree with Shift and the left button held.
	/// </summary>
	private static void ShiftDrop(ExcelData data)
	{
		DesignerForm form = null;
		foreach (Form open in Application.OpenForms)
			form = open as DesignerForm ?? form;
		TreeView tree = form == null ? null : Find<TreeView>(form);
		if (tree != null && tree.SelectedNode != null)
			data.DropOn(tree, tree.SelectedNode, 4 | 1);
	}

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
}
