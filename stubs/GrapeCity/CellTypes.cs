// Stand-in for GrapeCity InputMan for Spread and MultiRow (not served by any registry): the number and date cell
// types that the Spread stand-in shows and reads cells with, and MultiRow's up-down cell, with only the members
// UICommon calls. MultiRow's grid itself is not rebuilt: nothing in UICommon creates one.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using FarPoint.Win.Spread.CellType;
using GrapeCity.Win.Editors;
using GrapeCity.Win.Spread.InputMan.CellType.Fields;

namespace GrapeCity.Win.Spread.InputMan.CellType.Fields
{
    public abstract class NumberDisplayFieldInfo
    {
        internal abstract string Text(decimal value, string integerDigits, string decimalDigits);
    }

    public class NumberSignDisplayFieldInfo : NumberDisplayFieldInfo
    {
        public string NegativePattern { get; set; } = "-";
        internal override string Text(decimal value, string i, string d) => value < 0 ? NegativePattern : "";
    }

    public class NumberIntegerPartDisplayFieldInfo : NumberDisplayFieldInfo
    {
        /// <summary>ChrW(0) groups nothing.</summary>
        public char GroupSeparator { get; set; }
        public int MinDigits { get; set; } = 1;
        internal override string Text(decimal value, string i, string d)
        {
            i = i.TrimStart('0').PadLeft(MinDigits, '0');
            if (GroupSeparator == '\0') return i;
            for (int p = i.Length - 3; p > 0; p -= 3) i = i.Insert(p, GroupSeparator.ToString());
            return i;
        }
    }

    public class NumberDecimalSeparatorDisplayFieldInfo : NumberDisplayFieldInfo
    {
        internal override string Text(decimal value, string i, string d) => d.Length > 0 ? "." : "";
    }

    public class NumberDecimalPartDisplayFieldInfo : NumberDisplayFieldInfo
    {
        public int MinDigits { get; set; }
        internal override string Text(decimal value, string i, string d) => d;
    }
}

namespace GrapeCity.Win.Spread.InputMan.CellType
{
    /// <summary>Values outside MinValue..MaxValue are cleared when typed.</summary>
    public enum MaxMinBehavior { Clear }
    public enum EditorBaseFocusCursorPosition { Left }

    public class AlternateTextItem { public string Text { get; set; } }
    public class AlternateText
    {
        /// <summary>Shown for zero.</summary>
        public AlternateTextItem DisplayZero { get; } = new AlternateTextItem();
        /// <summary>Kept for zero while editing; the Spread stand-in edits the plain value.</summary>
        public AlternateTextItem Zero { get; } = new AlternateTextItem();
    }

    /// <summary>Input pattern ('#' digits, '.' point) and the signs typed before or after a value.</summary>
    public class NumberFields
    {
        internal string Pattern = "", NegativePrefix = "";
        public void SetFields(string pattern, string positivePrefix, string positiveSuffix, string negativePrefix, string negativeSuffix)
        {
            Pattern = pattern ?? ""; NegativePrefix = negativePrefix ?? "";
        }
    }

    public class CellDropDown { public bool AllowDrop { get; set; } = true; }

    /// <summary>Shows a number through its display fields (sign, grouped integer part, point, decimal part) and reads
    /// typed text through its input pattern, cut to the pattern's decimals and cleared outside the limits.</summary>
    public class GcNumberCellType : ICellType
    {
        public MaxMinBehavior MaxMinBehavior { get; set; }
        public decimal MaxValue { get; set; } = decimal.MaxValue;
        public decimal MinValue { get; set; } = decimal.MinValue;
        public AlternateText AlternateText { get; } = new AlternateText();
        public List<NumberDisplayFieldInfo> DisplayFields { get; } = new List<NumberDisplayFieldInfo>();
        public NumberFields Fields { get; } = new NumberFields();
        public CellDropDown DropDown { get; } = new CellDropDown();
        public List<object> SideButtons { get; } = new List<object>();
        public Spin Spin { get; } = new Spin();
        public EditorBaseFocusCursorPosition FocusPosition { get; set; }

        public string Format(object value)
        {
            if (value == null || value is DBNull) return "";
            decimal d = Convert.ToDecimal(value);
            if (d == 0 && AlternateText.DisplayZero.Text != null) return AlternateText.DisplayZero.Text;
            if (DisplayFields.Count == 0) return d.ToString(CultureInfo.CurrentCulture);
            string[] parts = Math.Abs(d).ToString(CultureInfo.InvariantCulture).Split('.');
            int minDecimals = DisplayFields.OfType<NumberDecimalPartDisplayFieldInfo>().Select(f => f.MinDigits).FirstOrDefault();
            string decimals = (parts.Length > 1 ? parts[1] : "").PadRight(minDecimals, '0');
            return string.Concat(DisplayFields.Select(f => f.Text(d, parts[0], decimals)));
        }

        public object Parse(string text)
        {
            string t = (text ?? "").Trim();
            bool negative = NegativeTyped(ref t);
            if (!decimal.TryParse(t.Replace(",", ""), NumberStyles.Number, CultureInfo.InvariantCulture, out var d)) return null;
            if (negative) d = -d;
            int point = Fields.Pattern.IndexOf('.');
            if (Fields.Pattern.Length > 0)
            {
                decimal scale = (decimal)Math.Pow(10, point < 0 ? 0 : Fields.Pattern.Length - point - 1);
                d = Math.Truncate(d * scale) / scale;
            }
            return d > MaxValue || d < MinValue ? null : (object)d;
        }

        private bool NegativeTyped(ref string t)
        {
            if (Fields.NegativePrefix.Length == 0 || !t.StartsWith(Fields.NegativePrefix)) return false;
            t = t.Substring(Fields.NegativePrefix.Length);
            return true;
        }
    }

    /// <summary>Shows a date as yyyy/MM/dd and reads typed text as a date.</summary>
    public class GcDateTimeCellType : ICellType
    {
        public string Format(object value) => value is DateTime d ? d.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) : Convert.ToString(value);
        public object Parse(string text) => DateTime.TryParse(text, out var d) ? d : (object)null;
    }
}

namespace GrapeCity.Win.MultiRow
{
    public enum CellButtonVisibility { WhenEditing, Always }

    /// <summary>MultiRow's up-down cell: where its editor goes and when its spin button shows.</summary>
    public class NumericUpDownCell
    {
        public CellButtonVisibility ShowSpinButton { get; set; }
        protected virtual Rectangle GetEditingControlBounds(Rectangle cellBounds, int rowIndex) => cellBounds;
    }
}
