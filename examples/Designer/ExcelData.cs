using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;

/// <summary>
/// What Excel puts on the clipboard when a cell range is dragged out of it: "Link" (the book, the sheet
/// and the R1C1 range), "HTML Format" (the cells as a table, merged cells with colspan/rowspan),
/// "Hyperlink" (an OLE hyperlink to the book and Sheet!Range) and "SymbolicLink" (the cell texts as
/// SYLK, positions relative to the range). Like an OLE drag source it hands out a new stream on each
/// GetData.
/// </summary>
public class ExcelData : DataObject
{
	/// <param name="file">the book, as "C:\dir\Book.xls"</param>
	/// <param name="range">"R2C1:R4C3", "R3C2", "C2" (a whole column) or "R5" (a whole row)</param>
	/// <param name="texts">the cell texts of the range, row by row</param>
	/// <param name="merges">merged cells as {row, column, rows, columns}, 0-based within the range</param>
	public ExcelData(string file, string sheet, string range, string[,] texts, params int[][] merges)
	{
		int cut = file.LastIndexOfAny(new[] { '\\', '/' }) + 1;
		SetData("Link", Encoding.GetEncoding(0).GetBytes("Excel\0" + file.Substring(0, cut) + "[" + file.Substring(cut) + "]" + sheet + "\0" + range + "\0\0"));
		StringBuilder html = new StringBuilder("Version:1.0\r\n<html>\r\n<body>\r\n<table>\r\n");
		StringBuilder sylk = new StringBuilder("ID;PWXL;N;E\r\n");
		for (int r = 0; r < texts.GetLength(0); r++)
		{
			html.Append("<tr height=18>\r\n");
			for (int c = 0; c < texts.GetLength(1); c++)
			{
				int[] merge = Array.Find(merges, m => m[0] <= r && r < m[0] + m[2] && m[1] <= c && c < m[1] + m[3]);
				if (merge != null && (merge[0] != r || merge[1] != c))
					continue;
				string span = merge == null ? "" : string.Format(" colspan={0} rowspan={1}", merge[3], merge[2]);
				html.AppendFormat("<td{0}>{1}</td>\r\n", span, texts[r, c]);
				if (texts[r, c] != "")
					sylk.AppendFormat("C;Y{0};X{1};K\"{2}\"\r\n", r + 1, c + 1, texts[r, c]);
			}
			html.Append("</tr>\r\n");
		}
		SetData("HTML Format", html.Append("</table>\r\n</body>\r\n</html>\r\n").ToString());
		SetData("SymbolicLink", Encoding.Default.GetBytes(sylk.Append("E\r\n").ToString()));
		SetData("Hyperlink", Hyperlink(file, sheet + "!" + range));
	}

	/// <summary>
	/// An OLE hyperlink with a file moniker: class id and version, flags (has moniker, absolute,
	/// has location), the file moniker (class id, anti count, ANSI path, end server, version, reserved,
	/// then the Unicode path), and the location.
	/// </summary>
	private static byte[] Hyperlink(string file, string location)
	{
		MemoryStream stream = new MemoryStream();
		BinaryWriter w = new BinaryWriter(stream);
		w.Write(new Guid("79EAC9D0-BAF9-11CE-8C82-00AA004BA90B").ToByteArray());
		w.Write(2);
		w.Write(0x0B);
		w.Write(new Guid("00000303-0000-0000-C000-000000000046").ToByteArray());
		w.Write((short)0);
		byte[] ansi = Encoding.ASCII.GetBytes(file + "\0");
		w.Write(ansi.Length);
		w.Write(ansi);
		w.Write((short)-1);
		w.Write((ushort)0xDEAD);
		w.Write(new byte[20]);
		byte[] path = Encoding.Unicode.GetBytes(file);
		w.Write(path.Length + 6);
		w.Write(path.Length);
		w.Write((short)3);
		w.Write(path);
		w.Write(location.Length + 1);
		w.Write(Encoding.Unicode.GetBytes(location + "\0"));
		return stream.ToArray();
	}

	/// <summary>
	/// Hands the data to a tree as Windows hands a drop on the node: DragEnter, DragOver and DragDrop with the
	/// key state (1 the left button, 4 Shift). Mono's drag and drop passes no key state, so a Shift drop goes this way.
	/// </summary>
	public void DropOn(TreeView tree, TreeNode node, int keyState)
	{
		Point p = tree.PointToScreen(new Point(node.Bounds.X + 4, node.Bounds.Bottom - 2));
		DragEventArgs e = new DragEventArgs(this, keyState, p.X, p.Y, DragDropEffects.Copy | DragDropEffects.Link, DragDropEffects.None);
		foreach (string name in new[] { "OnDragEnter", "OnDragOver", "OnDragDrop" })
			typeof(Control).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(tree, new object[] { e });
	}

	public override object GetData(string format, bool autoConvert)
	{
		object data = base.GetData(format, autoConvert);
		return data is byte[] ? new MemoryStream((byte[])data) : data;
	}

	public override object GetData(string format)
	{
		return GetData(format, true);
	}
}
