/*
 * Describes a single cell or a rectangular range by zero-based row and column indexes, and
 * converts it to and from A1-style text such as "B3" or "A1:C5" for a property grid. The four
 * index setters keep the cached RangeCell flag in step with the indexes. ToString builds column
 * letters with ToColumnName, and CellPositionConverter.ConvertFrom parses text through
 * GetPosition, then fills a new CellPosition through those same setters. Both directions handle
 * one to three column letters.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// セルの配置位置を保持するクラスです。
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(CellPositionConverter))]
    public class CellPosition
    {
        /// <summary>
        /// The indexes are stored exactly as given. The end may lie before the start, and nothing
        /// reorders them.
        /// </summary>
        int startRowIndex;
        int startColumnIndex;
        int endRowIndex;
        int endColumnIndex;
        /// <summary>
        /// Holds the cached result of IsRangeCell, refreshed by each index setter. RangeCell's own
        /// setter can overwrite it until the next index assignment.
        /// </summary>
        bool rangeCell;

        [PropertyDisplayName("開始行番号")]
        public int StartRowIndex
        {
            get { return startRowIndex; }
            set
            {
                startRowIndex = value;
                rangeCell = IsRangeCell;
            }
        }

        [PropertyDisplayName("開始列番号")]
        public int StartColumnIndex
        {
            get { return startColumnIndex; }
            set
            {
                startColumnIndex = value;
                rangeCell = IsRangeCell;
            }
        }

        [PropertyDisplayName("終了行番号")]
        public int EndRowIndex
        {
            get { return endRowIndex; }
            set
            {
                endRowIndex = value;
                rangeCell = IsRangeCell;
            }
        }

        [PropertyDisplayName("終了列番号")]
        public int EndColumnIndex
        {
            get { return endColumnIndex; }
            set
            {
                endColumnIndex = value;
                rangeCell = IsRangeCell;
            }
        }

        [Browsable(false)]
        public bool RangeCell
        {
            get { return rangeCell; }
            set { rangeCell = value; }
        }

        /// <summary>
        /// A1 形式のセル番地を返します。範囲の場合は "A1:B2" の形式になります。
        /// </summary>
        public override string ToString()
        {
            // Rows are shown one-based, so startRowIndex 0 gives "A1". The range suffix depends on
            // the indexes, not on rangeCell, so start (0,0) with end (1,1) gives "A1:B2".
            string address = ToColumnName(startColumnIndex) + (startRowIndex + 1).ToString();
            if (startColumnIndex != endColumnIndex || startRowIndex != endRowIndex)
            {
                string endAddress = ToColumnName(endColumnIndex) + (endRowIndex + 1).ToString();
                address = address + ":" + endAddress;
            }
            return address;
        }

        /// <summary>
        /// Produces bijective base-26 letters, where the offset makes each modulo step wrap so that
        /// a zero digit prints as 'A'. Index 0 gives number 16874, and 16874 % 26 = 0, so the
        /// result is "A". Index 26 gives 16900, where 16900 % 676 / 26 = 0 and 16900 % 26 = 0, so
        /// the result is "AA". Index 702 gives 17576, where every term is 0, so the result is
        /// "AAA".
        /// </summary>
        static string ToColumnName(int columnIndex)
        {
            int number = 16873 + columnIndex + 1;
            string name = "";
            // A third letter appears only after column 702 (ZZ), and a second letter only after
            // column 26 (Z).
            if (columnIndex + 1 > 702)
            {
                name = ((char)('A' + number % 17576 / 676)).ToString();
            }
            if (columnIndex + 1 > 26)
            {
                name += (char)('A' + number % 676 / 26);
            }
            name += (char)('A' + number % 26);
            return name;
        }

        bool IsRangeCell
        {
            get
            {
                if (startColumnIndex != endColumnIndex)
                {
                    return true;
                }
                if (startRowIndex != endRowIndex)
                {
                    return true;
                }
                return false;
            }
        }

        public CellPosition()
        {
        }
    }

    /// <summary>
    /// CellPosition と A1 形式の文字列を相互に変換します。
    /// </summary>
    public class CellPositionConverter : ExpandableObjectConverter
    {
        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
        {
            if (destinationType == typeof(CellPosition))
            {
                return true;
            }
            return base.CanConvertTo(context, destinationType);
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value is CellPosition)
            {
                return ((CellPosition)value).ToString();
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            if (sourceType == typeof(string))
            {
                return true;
            }
            return base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (value is string)
            {
                // The text is upper-cased and trimmed first, so " b2:c4 " parses like "B2:C4".
                // Only the first colon splits the text. In "A1:B2:C3" the end part "B2:C3" fails
                // in GetPosition, so the result is just A1.
                string text = ((string)value).ToUpper().Trim();
                string startText = text;
                string endText = "";
                int separator = text.IndexOf(":");
                if (separator >= 0)
                {
                    startText = text.Substring(0, separator);
                    endText = text.Substring(separator + 1, text.Length - separator - 1);
                }

                Point position = GetPosition(startText);
                // A result is built only when the start part is valid. "A0" gives row -1, so it is
                // handed to the base converter along with any unparsable text.
                if (position.X >= 0 && position.Y >= 0)
                {
                    CellPosition cellPosition = new CellPosition();
                    cellPosition.StartRowIndex = cellPosition.EndRowIndex = position.Y;
                    cellPosition.StartColumnIndex = cellPosition.EndColumnIndex = position.X;
                    // A malformed end part is ignored silently, leaving a single cell. The parts
                    // are not reordered, so "C3:A1" keeps C3 as the start and A1 as the end.
                    if (endText.Length != 0)
                    {
                        position = GetPosition(endText);
                        if (position.X >= 0 && position.Y >= 0)
                        {
                            cellPosition.EndRowIndex = position.Y;
                            cellPosition.EndColumnIndex = position.X;
                        }
                    }
                    return cellPosition;
                }
            }
            return base.ConvertFrom(context, culture, value);
        }

        /// <summary>
        /// Returns the zero-based (column, row), or (-1, -1). The letters array acts as a
        /// three-slot shift register seeded with {0, 24, 25}, and with + 703 and % 17576 any
        /// missing leading letters drop out. For "A1" the slots are {24, 25, 0}, and (16224 + 650 +
        /// 0 + 703) % 17576 = 1, so X = 0. For "AA" the result is 27, so X = 26. For "AAA" it is
        /// 703, so X = 702.
        /// </summary>
        Point GetPosition(string text)
        {
            Point position = new Point(-1, -1);
            int[] letters = new int[] { 0, 24, 25 };
            int count = 0;
            // At most three letters are consumed. A fourth letter is left for int.TryParse, which
            // then fails, so "ABCD1" yields (-1, -1).
            while (count < 3 && count < text.Length && text[count] >= 'A' && text[count] <= 'Z')
            {
                letters[0] = letters[1];
                letters[1] = letters[2];
                letters[2] = text[count] - 'A';
                count++;
            }
            if (count > 0)
            {
                int column = (letters[0] * 676 + letters[1] * 26 + letters[2] + 703) % 17576;
                int row;
                if (int.TryParse(text.Substring(count), out row))
                {
                    position.X = column - 1;
                    position.Y = row - 1;
                }
            }
            return position;
        }

        /// <summary>
        /// Passes the incoming attribute filter through and wraps each resulting descriptor in
        /// PropertyDisplayPropertyDescriptor. The expanded rows in the grid come from these
        /// wrappers.
        /// </summary>
        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
        {
            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(value, attributes, true);
            PropertyDescriptorCollection result = new PropertyDescriptorCollection(new PropertyDescriptor[0]);
            foreach (PropertyDescriptor property in properties)
            {
                result.Add(new PropertyDisplayPropertyDescriptor(property));
            }
            return result;
        }

        public CellPositionConverter()
        {
        }
    }
}
