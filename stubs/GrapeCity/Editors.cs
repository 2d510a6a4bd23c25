// Stand-in for GrapeCity InputMan (not served by any registry): text, number, date, date-time and time boxes and
// a multi-column combo, built on Windows Forms TextBox and ComboBox, and the range validators, with only the
// members UICommon calls. Values are read from and shown in the box's text; Up/Down and the mouse wheel spin the
// value while Spin.AllowSpin is on.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace GrapeCity.Win.Editors
{
    public class Spin { public bool AllowSpin { get; set; } = true; }

    public class GcTextBox : TextBox
    {
        public GcTextBox(IContainer container) { container?.Add(this); }
    }

    /// <summary>A text box holding a value of T, or Nothing when empty or unreadable.</summary>
    public abstract class GcEditorBase<T> : TextBox where T : struct
    {
        protected GcEditorBase(IContainer container) { container?.Add(this); }
        public Spin Spin { get; } = new Spin();
        public T? Value { get => Read(Text.Trim()); set => Text = value == null ? "" : Show(value.Value); }
        protected abstract T? Read(string text);
        protected abstract string Show(T value);
        protected abstract T Step(T value, int step);

        private void SpinBy(int step) { if (Spin.AllowSpin && Value != null) Value = Step(Value.Value, step); }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled || (e.KeyData != Keys.Up && e.KeyData != Keys.Down)) return;
            SpinBy(e.KeyData == Keys.Up ? 1 : -1);
            e.Handled = true;
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            SpinBy(Math.Sign(e.Delta));
        }
    }

    public class GcNumber : GcEditorBase<decimal>
    {
        public GcNumber(IContainer container) : base(container) { }
        public decimal MaxValue { get; set; } = decimal.MaxValue;
        public decimal MinValue { get; set; } = decimal.MinValue;
        /// <summary>
        /// Typed text is read here without checking MinValue and MaxValue, so only spinning keeps
        /// the value between them. InputMan's number box also holds typed values to its limits.
        /// </summary>
        protected override decimal? Read(string text) =>
            decimal.TryParse(text, NumberStyles.Number, CultureInfo.CurrentCulture, out var d) ? d : (decimal?)null;
        protected override string Show(decimal value) => value.ToString(CultureInfo.CurrentCulture);
        protected override decimal Step(decimal value, int step) => Math.Min(MaxValue, Math.Max(MinValue, value + step));
    }

    public class GcDate : GcEditorBase<DateTime>
    {
        public GcDate(IContainer container) : base(container) { }
        /// <summary>
        /// The pattern is fixed in this stub and is used both to read and to show. InputMan's date
        /// boxes take their input and display patterns from their field settings.
        /// </summary>
        protected virtual string Format => "yyyy/MM/dd";
        protected override DateTime? Read(string text) =>
            DateTime.TryParseExact(text, Format, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : (DateTime?)null;
        protected override string Show(DateTime value) => value.ToString(Format, CultureInfo.InvariantCulture);
        protected override DateTime Step(DateTime value, int step) => value.AddDays(step);
    }

    public class GcDateTime : GcDate
    {
        public GcDateTime(IContainer container) : base(container) { }
        protected override string Format => "yyyy/MM/dd HH:mm:ss";
    }

    public class GcTime : GcEditorBase<TimeSpan>
    {
        public GcTime(IContainer container) : base(container) { }
        protected override TimeSpan? Read(string text) =>
            TimeSpan.TryParseExact(text, @"hh\:mm\:ss", CultureInfo.InvariantCulture, out var t) ? t : (TimeSpan?)null;
        protected override string Show(TimeSpan value) => value.ToString(@"hh\:mm\:ss");
        protected override TimeSpan Step(TimeSpan value, int step) => value.Add(TimeSpan.FromSeconds(step));
    }

    public enum ValueProcessOption { Public, Paste }

    /// <summary>What is done with a value outside a range: Paste puts the nearest limit in; Public leaves the value
    /// and keeps the focus in the box until it is mended.</summary>
    public class ValueProcess { public ValueProcessOption ValueProcessOption { get; set; } }

    /// <summary>Checks a box's value against its ranges when the box is validated (on leaving it).</summary>
    public abstract class GcRangeValidator<T> where T : struct, IComparable<T>
    {
        public class InvalidRange { public T? MinValue { get; set; } public T? MaxValue { get; set; } }

        private readonly Dictionary<Control, List<InvalidRange>> items = new Dictionary<Control, List<InvalidRange>>();
        private readonly Dictionary<Control, List<ValueProcess>> actions = new Dictionary<Control, List<ValueProcess>>();

        public List<InvalidRange> GetValidateItems(Control control) { Attach(control); return items[control]; }
        public List<ValueProcess> GetValidateActions(Control control) { Attach(control); return actions[control]; }

        private void Attach(Control control)
        {
            if (items.ContainsKey(control)) return;
            items[control] = new List<InvalidRange>();
            actions[control] = new List<ValueProcess>();
            control.Validating += (s, e) => Validate((GcEditorBase<T>)control, e);
        }

        private void Validate(GcEditorBase<T> box, CancelEventArgs e)
        {
            foreach (var range in items[box])
            {
                T? value = box.Value;
                if (value == null) return;
                T? limit = range.MinValue != null && value.Value.CompareTo(range.MinValue.Value) < 0 ? range.MinValue
                         : range.MaxValue != null && value.Value.CompareTo(range.MaxValue.Value) > 0 ? range.MaxValue : null;
                if (limit == null) continue;
                if (actions[box].Exists(a => a.ValueProcessOption == ValueProcessOption.Paste)) box.Value = limit;
                else e.Cancel = true;
            }
        }
    }

    public class GcNumberValidator : GcRangeValidator<decimal> { }

    public class GcDateValidator : GcRangeValidator<DateTime> { }

    public class DropDownOpeningEventArgs : CancelEventArgs { }

    public class SubItem
    {
        public object Value { get; set; }
    }

    public class ListItem
    {
        public ListItem(object[] values) { foreach (var v in values) SubItems.Add(new SubItem { Value = v }); }
        public List<SubItem> SubItems { get; } = new List<SubItem>();
        public Color BackColor { get; set; }
    }

    public class ListColumn
    {
        public ListColumn(string name) { }
        public int Width { get; set; } = 100;
        public bool Visible { get; set; } = true;
        public ListColumnSubItem DefaultSubItem { get; } = new ListColumnSubItem();
    }

    public class ListColumnSubItem { public ContentAlignment ContentAlignment { get; set; } = ContentAlignment.MiddleLeft; }

    public class ListColumnCollection : List<ListColumn> { }

    public class ListHeaderPane { public bool Visible { get; set; } = true; }

    /// <summary>The drop-down list's size (the combo's DropDownWidth and DropDownHeight) and whether it may be resized.</summary>
    public class DropDown
    {
        private readonly ComboBox owner;
        internal DropDown(ComboBox owner) { this.owner = owner; }
        /// <summary>
        /// AllowResize is only stored, and the list's size changes only through Size. InputMan lets
        /// the user resize the drop-down when this is on.
        /// </summary>
        public bool AllowResize { get; set; } = true;
        public Size Size { get => new Size(owner.DropDownWidth, owner.DropDownHeight); set { owner.DropDownWidth = value.Width; owner.DropDownHeight = value.Height; } }
    }

    /// <summary>A combo of ListItems: the box shows the sub-item at TextSubItemIndex, the list the visible columns, each
    /// item on its own BackColor. F4 and Alt+Up/Down open the list; OnDropDownOpening may cancel any opening.</summary>
    public class GcComboBox : ComboBox
    {
        public GcComboBox(IContainer container)
        {
            container?.Add(this);
            DrawMode = DrawMode.OwnerDrawFixed;
            FormattingEnabled = true;
            DropDown = new DropDown(this);
        }

        /// <summary>
        /// ReadOnly is only stored here, so the box still takes typing and list choices. In
        /// InputMan, ReadOnly keeps the user from changing the value.
        /// </summary>
        public bool ReadOnly { get; set; }
        public bool UseCompatibleDrawing { get; set; }
        public int ValueSubItemIndex { get; set; }
        public int TextSubItemIndex { get; set; }
        public new DropDown DropDown { get; }
        /// <summary>
        /// The list here never draws a header row, so this Visible has no effect. InputMan shows
        /// the list columns' headers in this pane.
        /// </summary>
        public ListHeaderPane ListHeaderPane { get; } = new ListHeaderPane();
        public ListColumnCollection ListColumns { get; } = new ListColumnCollection();

        protected virtual void OnDropDownOpening(DropDownOpeningEventArgs e) { }

        private bool MayOpen()
        {
            var e = new DropDownOpeningEventArgs();
            OnDropDownOpening(e);
            return !e.Cancel;
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.KeyData == Keys.F4 || e.KeyData == (Keys.Alt | Keys.Down) || e.KeyData == (Keys.Alt | Keys.Up))
            {
                e.Handled = true;
                if (!DroppedDown && MayOpen()) DroppedDown = true;
                return;
            }
            base.OnKeyDown(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (DroppedDown || MayOpen()) base.OnMouseDown(e);
        }

        private string SubText(ListItem item, int index) =>
            item != null && index >= 0 && index < item.SubItems.Count ? Convert.ToString(item.SubItems[index].Value) : "";

        protected override void OnFormat(ListControlConvertEventArgs e)
        {
            if (e.ListItem is ListItem item) e.Value = SubText(item, TextSubItemIndex);
            base.OnFormat(e);
        }

        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            if (e.Index < 0) { e.DrawBackground(); return; }
            var item = Items[e.Index] as ListItem;
            bool selected = (e.State & DrawItemState.Selected) != 0;
            Color back = selected || item == null || item.BackColor.IsEmpty ? e.BackColor : item.BackColor;
            using (var b = new SolidBrush(back)) e.Graphics.FillRectangle(b, e.Bounds);
            var r = e.Bounds;
            if ((e.State & DrawItemState.ComboBoxEdit) != 0 || ListColumns.Count == 0)
                TextRenderer.DrawText(e.Graphics, SubText(item, TextSubItemIndex), e.Font, r, e.ForeColor, TextFormatFlags.VerticalCenter);
            else
                for (int i = 0; i < ListColumns.Count; i++)
                {
                    if (!ListColumns[i].Visible) continue;
                    TextRenderer.DrawText(e.Graphics, SubText(item, i), e.Font, new Rectangle(r.X, r.Y, ListColumns[i].Width, r.Height), e.ForeColor, TextFormatFlags.VerticalCenter);
                    r.X += ListColumns[i].Width;
                }
        }
    }
}
