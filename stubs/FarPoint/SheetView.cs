// Stand-in for FarPoint Spread (not served by any registry): the sheet model that UICommon reads and writes,
// with only the members it calls, plus a column label for the custom column headers that text export writes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using FarPoint.Win.Spread.CellType;

namespace FarPoint.Win
{
    public enum HorizontalScrollMode { Normal, Container }
    public enum VisualStyles { Auto, On }
}

namespace FarPoint.Win.Spread.Model
{
    public enum SelectionPolicy { Range, Single }
}

namespace FarPoint.Win.Spread
{
    public enum OperationMode { Normal, RowMode, SingleSelect }
    public enum SelectionStyles { SelectionColors, SelectionRenderer }
    public enum TextFileFlags { None }
    public enum IncludeHeaders { ColumnHeadersCustomOnly }

    /// <summary>Style of a cell as composed from cell, column and sheet; also the sheet's and headers' default style.</summary>
    public class StyleInfo
    {
        public Color BackColor { get; set; }
        public bool Locked { get; set; }
        public bool TabStop { get; set; } = true;
        public bool CanFocus { get; set; } = true;
        public ICellType CellType { get; set; }
        public VisualStyles VisualStyles { get; set; }
        public GradientHeaderRenderer Renderer { get; set; }
    }

    public class Row
    {
        internal SheetView Owner;
        private Color backColor; private bool visible = true; private int height = 20;
        public Color BackColor { get => backColor; set { backColor = value; Owner?.Changed(); } }
        public bool Visible { get => visible; set { visible = value; Owner?.Changed(); } }
        public int Height { get => height; set { height = value; Owner?.Changed(); } }
        internal Row Copy(SheetView owner) { var r = (Row)MemberwiseClone(); r.Owner = owner; return r; }
    }

    public class Column
    {
        internal SheetView Owner;
        private bool visible = true; private int width = 80; private ICellType cellType; private string label;
        public int Index => Owner.cols.IndexOf(this);
        public bool Visible { get => visible; set { visible = value; Owner?.Changed(); } }
        public int Width { get => width; set { width = value; Owner?.Changed(); } }
        public ICellType CellType { get => cellType; set { cellType = value; Owner?.Changed(); } }
        public bool? Locked { get; set; }
        /// <summary>Custom column header text; Nothing shows the column letter and is no custom header.</summary>
        public string Label { get => label; set { label = value; Owner?.Changed(); } }
        internal Column Copy(SheetView owner) { var c = (Column)MemberwiseClone(); c.Owner = owner; return c; }
    }

    internal class CellData { public object Value; public ICellType CellType; public Color BackColor; public bool? Locked; }

    public class Cell
    {
        private readonly SheetView sheet; private readonly Row row; private readonly Column col;
        internal Cell(SheetView sheet, Row row, Column col) { this.sheet = sheet; this.row = row; this.col = col; }
        private CellData Data => sheet.Data(row, col, false) ?? new CellData();
        private void Set(Action<CellData> set) { set(sheet.Data(row, col, true)); sheet.Changed(); }
        public object Value { get => Data.Value; set => Set(d => d.Value = value); }
        public ICellType CellType { get => Data.CellType; set => Set(d => d.CellType = value); }
        public Color BackColor { get => Data.BackColor; set => Set(d => d.BackColor = value); }
        public bool Locked { get => Data.Locked ?? false; set => Set(d => d.Locked = value); }
        /// <summary>The value as the cell's type shows it; set, it is read by the cell's type.</summary>
        public string Text
        {
            // Text here formats and parses with the cell's or the column's cell type only. It
            // never uses the sheet's DefaultStyle cell type, which GetStyleInfo falls back to.
            // Spread reads text through the composed cell type.
            get { var t = Data.CellType ?? col.CellType; return t != null ? t.Format(Value) : Convert.ToString(Value); }
            set { var t = Data.CellType ?? col.CellType; Value = t != null ? t.Parse(value) : value; }
        }
    }

    public class RowCollection
    {
        private readonly SheetView s;
        internal RowCollection(SheetView s) { this.s = s; }
        public Row this[int i] => s.rows[i];
        /// <summary>
        /// Rows.Default is a separate row with no owner, so its settings reach no row of this
        /// sheet. In Spread, the default row's settings apply to every row that sets none of its
        /// own.
        /// </summary>
        public Row Default { get; } = new Row();
    }

    public class ColumnCollection : IEnumerable<Column>
    {
        private readonly SheetView s;
        internal ColumnCollection(SheetView s) { this.s = s; }
        public Column this[int i] => s.cols[i];
        public int Count => s.cols.Count;
        public IEnumerator<Column> GetEnumerator() => s.cols.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CellCollection
    {
        private readonly SheetView s;
        internal CellCollection(SheetView s) { this.s = s; }
        public Cell this[int row, int column] => new Cell(s, s.rows[row], s.cols[column]);
    }

    public class AlternatingRow { public Color BackColor { get; set; } }

    public class HeaderColumn { public bool Visible { get; set; } = true; public int Width { get; set; } = 40; }

    public class SheetHeader
    {
        public StyleInfo DefaultStyle { get; } = new StyleInfo();
        public List<HeaderColumn> Columns { get; } = new List<HeaderColumn> { new HeaderColumn() };
    }

    /// <summary>One sheet: rows, columns, cells and their styles, the active cell, selections and text export.</summary>
    public class SheetView : IDisposable
    {
        internal List<Row> rows = new List<Row>();
        internal List<Column> cols = new List<Column>();
        private Dictionary<(Row, Column), CellData> data = new Dictionary<(Row, Column), CellData>();
        internal List<Rectangle> selections = new List<Rectangle>();
        internal event Action ChangedEvent;
        private int activeRow, activeColumn;

        public SheetView() { Init(); }
        private void Init()
        {
            Rows = new RowCollection(this); Columns = new ColumnCollection(this); Cells = new CellCollection(this);
        }
        internal void Changed() => ChangedEvent?.Invoke();
        internal CellData Data(Row r, Column c, bool create)
        {
            if (!data.TryGetValue((r, c), out var d) && create) data[(r, c)] = d = new CellData();
            return d;
        }

        public RowCollection Rows { get; private set; }
        public ColumnCollection Columns { get; private set; }
        public CellCollection Cells { get; private set; }
        public string SheetName { get; set; }
        public bool Protect { get; set; } = true;
        public OperationMode OperationMode { get; set; }
        public SelectionStyles SelectionStyle { get; set; }
        public Model.SelectionPolicy SelectionPolicy { get; set; }
        public Color SelectionBackColor { get; set; } = SystemColors.Highlight;
        public StyleInfo DefaultStyle { get; } = new StyleInfo();
        public SheetHeader ColumnHeader { get; } = new SheetHeader();
        public SheetHeader RowHeader { get; } = new SheetHeader();
        public AlternatingRow[] AlternatingRows { get; } = { new AlternatingRow(), new AlternatingRow() };

        public int RowCount
        {
            get => rows.Count;
            set { while (rows.Count < value) rows.Add(new Row { Owner = this }); if (value < rows.Count) rows.RemoveRange(value, rows.Count - value); Changed(); }
        }
        public int ColumnCount
        {
            get => cols.Count;
            set { while (cols.Count < value) cols.Add(new Column { Owner = this }); if (value < cols.Count) cols.RemoveRange(value, cols.Count - value); Changed(); }
        }
        public void RemoveRows(int row, int count) { rows.RemoveRange(row, count); Changed(); }
        public void RemoveColumns(int column, int count) { cols.RemoveRange(column, count); Changed(); }

        public int ActiveRowIndex { get => activeRow; set { activeRow = value; Changed(); } }
        public int ActiveColumnIndex { get => activeColumn; set { activeColumn = value; Changed(); } }

        /// <summary>Selects a block; -1 as column (or row) and count selects whole rows (or columns). In RowMode and
        /// SingleSelect one block is selected at a time.</summary>
        public void AddSelection(int row, int column, int rowCount, int columnCount)
        {
            if (OperationMode != OperationMode.Normal) selections.Clear();
            selections.Add(new Rectangle(column, row, columnCount, rowCount));
            Changed();
        }
        internal bool IsSelected(int r, int c) => selections.Any(s =>
            (s.Y < 0 || (r >= s.Y && r < s.Y + s.Height)) && (s.X < 0 || (c >= s.X && c < s.X + s.Width)));

        /// <summary>
        /// The composed BackColor here comes from the cell or its row only, never from the column
        /// or the sheet's DefaultStyle. Spread's composed style also takes those into account.
        /// </summary>
        public StyleInfo GetStyleInfo(int row, int column)
        {
            Row r = rows[row]; Column c = cols[column];
            data.TryGetValue((r, c), out var d);
            return new StyleInfo
            {
                BackColor = d != null && !d.BackColor.IsEmpty ? d.BackColor : r.BackColor,
                Locked = d?.Locked ?? c.Locked ?? DefaultStyle.Locked,
                TabStop = DefaultStyle.TabStop,
                CanFocus = DefaultStyle.CanFocus,
                CellType = d?.CellType ?? c.CellType ?? DefaultStyle.CellType,
            };
        }

        public SheetView Clone()
        {
            var s = (SheetView)MemberwiseClone();
            s.ChangedEvent = null;
            s.rows = rows.Select(r => r.Copy(s)).ToList();
            s.cols = cols.Select(c => c.Copy(s)).ToList();
            s.selections = new List<Rectangle>(selections);
            s.data = new Dictionary<(Row, Column), CellData>();
            for (int r = 0; r < rows.Count; r++)
                for (int c = 0; c < cols.Count; c++)
                    if (data.TryGetValue((rows[r], cols[c]), out var d))
                        s.data[(s.rows[r], s.cols[c])] = new CellData { Value = d.Value, CellType = d.CellType, BackColor = d.BackColor, Locked = d.Locked };
            s.Init();
            return s;
        }

        /// <summary>Writes the cells' values (TextFileFlags.None: unformatted), each between cellDelimiter, in the
        /// system's default encoding. ColumnHeadersCustomOnly writes a first line of the custom column labels
        /// when any column has one.</summary>
        public bool SaveTextFile(string fileName, TextFileFlags flags, IncludeHeaders headers, string rowDelimiter, string columnDelimiter, string cellDelimiter)
        {
            // This stub never reads flags or headers. It writes the label line whenever any column
            // has a Label, and it returns true unless File.WriteAllText throws. In Spread, these
            // arguments choose the text format and which headers are written.
            string Field(object v) => cellDelimiter + Convert.ToString(v, CultureInfo.CurrentCulture).Replace(cellDelimiter, cellDelimiter + cellDelimiter) + cellDelimiter;
            var sb = new StringBuilder();
            if (cols.Any(c => c.Label != null))
                sb.Append(string.Join(columnDelimiter, cols.Select(c => Field(c.Label)))).Append(rowDelimiter);
            foreach (var r in rows)
                sb.Append(string.Join(columnDelimiter, cols.Select(c => Field(data.TryGetValue((r, c), out var d) ? d.Value : null)))).Append(rowDelimiter);
            File.WriteAllText(fileName, sb.ToString(), Encoding.Default);
            return true;
        }

        public void Dispose() { ChangedEvent = null; }
    }
}

namespace FarPoint.Win.Spread.CellType
{
    /// <summary>How a cell type shows a value as text and reads typed text back.</summary>
    public interface ICellType
    {
        string Format(object value);
        object Parse(string text);
    }

    public class TextCellType : ICellType
    {
        public string Format(object value) => Convert.ToString(value);
        public object Parse(string text) => text;
    }

    public class NumberCellType : ICellType
    {
        /// <summary>The pop-up calculator; this stand-in has none to show.</summary>
        public bool EnableSubEditor { get; set; } = true;
        protected virtual string Pattern => "N";
        protected virtual decimal Scale => 1;
        public string Format(object value) => value == null ? "" : Convert.ToDecimal(value).ToString(Pattern);
        public object Parse(string text) =>
            decimal.TryParse(text.Replace("%", ""), NumberStyles.Any, CultureInfo.CurrentCulture, out var d) ? d / Scale : (object)null;
    }

    public class CurrencyCellType : NumberCellType { protected override string Pattern => "C"; }

    public class PercentCellType : NumberCellType { protected override string Pattern => "P0"; protected override decimal Scale => 100; }

    /// <summary>Paints header cells top to bottom in a gradient; an empty colour means the system control colour.</summary>
    public class GradientHeaderRenderer
    {
        public Color ActiveTopColor { get; set; }
        public Color ActiveBottomColor { get; set; }
        public Color TopColor { get; set; }
        public Color BottomColor { get; set; }
        public Color SelectionTopColor { get; set; }
        public Color SelectionBottomColor { get; set; }

        internal void Paint(Graphics g, Rectangle r, bool active, bool selected)
        {
            Color Or(Color c) => c.IsEmpty ? SystemColors.Control : c;
            Color top = active ? ActiveTopColor : selected ? SelectionTopColor : TopColor;
            Color bottom = active ? ActiveBottomColor : selected ? SelectionBottomColor : BottomColor;
            using (var b = new System.Drawing.Drawing2D.LinearGradientBrush(r, Or(top), Or(bottom), 90f)) g.FillRectangle(b, r);
        }
    }
}
