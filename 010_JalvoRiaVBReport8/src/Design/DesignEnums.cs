/*
 * Defines the constants and enums the design tree uses for node kinds, value types, repetition,
 * cell addressing, fill patterns, border styles and font styles. It also adds global aliases so
 * that other files can refer to three of these enums by other names. Several enums give a Japanese
 * name and an English name the same number, so a value parsed from either name is identical.
 */
global using DropDataType = JalvoRia.VBReport8.Design.DataType;
global using VBStyle = JalvoRia.VBReport8.Design.PatternStyle;
global using XlsLineStyle = JalvoRia.VBReport8.Design.BorderStyle;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// セル情報の種類 (エディタはツリーの画像番号として数で使います)
    /// </summary>
    public static class InfoKind
    {
        /// <summary>セクションレポートのブック</summary>
        public const int Page = -1;
        /// <summary>単票 (SimpleGrid) のブック</summary>
        public const int ReportInfo = 0;
        /// <summary>シート</summary>
        public const int RootCell = 1;
        /// <summary>データのセル (範囲ならセクションの明細)</summary>
        public const int Cell = 2;
        /// <summary>
        /// These section kinds follow Cell, so the kinds used for cells run from 2 to 4.
        /// </summary>
        public const int SectionHeaderCell = 3;
        public const int SectionFooterCell = 4;
    }

    /// <summary>
    /// セルに設定する値のデータ種別 (ドロップしたセルの種別 DropDataType も同じ型)
    /// </summary>
    public enum DataType
    {
        文字列 = 0,
        String = 0,
        Int = 1,
        Double = 2,
        DateTime = 3,
        /// <summary>
        /// MultiCell and Auto come after the four value types, so code that treats 0 to 3 as plain
        /// typed values keeps working.
        /// </summary>
        FixedValue = 4,
        /// <summary>子のセルが値を持つ範囲</summary>
        MultiCell = 5,
        /// <summary>値をそのまま書きます</summary>
        Auto = 6,
    }

    /// <summary>
    /// 繰返しの方向 (Horizontaly は行の帯を下へ、Verticaly は列の帯を右へ繰り返します)
    /// </summary>
    public enum RepeatType
    {
        /// <summary>
        /// None, Default and なし are one value. Column equals Horizontaly, and Row equals Verticaly.
        /// </summary>
        なし = 0,
        None = 0,
        Default = 0,
        Horizontaly = 1,
        Column = 1,
        Verticaly = 2,
        Row = 2,
    }

    /// <summary>
    /// 繰返しの条件 (回数指定は RepeatTimes 回、データ件数は Tables[0] の行数)
    /// </summary>
    public enum RepeatCondition
    {
        回数指定 = 0,
        Times = 0,
        データ件数 = 1,
    }

    /// <summary>
    /// セルの指定方法
    /// </summary>
    public enum CellType
    {
        /// <summary>セル位置の A1 形式の文字列</summary>
        CellString = 0,
        Static = 0,
        /// <summary>セル位置の列と行の番号</summary>
        CellAlphabet = 1,
        /// <summary>ID (変数名 **name やセル番地)</summary>
        ID = 2,
    }

    /// <summary>
    /// 塗りつぶしのパターン (JalvoRia.VBReport8.Pattern と同じ値、Pattern_Invalid は設定しない)
    /// </summary>
    public enum PatternStyle
    {
        /// <summary>
        /// -1 lies outside the shifted values, so it cannot collide with any real pattern.
        /// </summary>
        Pattern_Invalid = -1,
        Pattern_None = 0,
        /// <summary>
        /// The style number sits in the top byte, shifted left by 24 bits. For example,
        /// Pattern_Gray50 is 2 &lt;&lt; 24 = 33554432, while Pattern_None stays 0.
        /// </summary>
        Pattern_Solid = 1 << 24,
        Pattern_Gray50 = 2 << 24,
        Pattern_Gray75 = 3 << 24,
        Pattern_Gray25 = 4 << 24,
        Pattern_Horizontal = 5 << 24,
        Pattern_Vertical = 6 << 24,
        Pattern_Down = 7 << 24,
        Pattern_Up = 8 << 24,
        Pattern_Checker = 9 << 24,
        Pattern_SemiGray75 = 10 << 24,
        Pattern_LightHorizontal = 11 << 24,
        Pattern_LightVertical = 12 << 24,
        Pattern_LightDown = 13 << 24,
        Pattern_LightUp = 14 << 24,
        Pattern_Grid = 15 << 24,
        Pattern_CrissCross = 16 << 24,
        Pattern_Gray16 = 17 << 24,
        Pattern_Gray8 = 18 << 24,
    }

    /// <summary>
    /// 罫線の種類 (JalvoRia.VBReport8.BorderStyle と同じ値、設定しない は罫線を変えません)
    /// </summary>
    public enum BorderStyle
    {
        /// <summary>
        /// -1 is a sentinel below all shifted styles. LineNone (0) is a real setting that removes
        /// the line.
        /// </summary>
        設定しない = -1,
        Invalid = -1,
        LineNone = 0,
        /// <summary>
        /// The border styles use the same top-byte layout as the patterns, so Double is 6 &lt;&lt;
        /// 24 = 100663296.
        /// </summary>
        Thin = 1 << 24,
        Medium = 2 << 24,
        Dashed = 3 << 24,
        Dotted = 4 << 24,
        Thick = 5 << 24,
        Double = 6 << 24,
        Hair = 7 << 24,
        MediumDashed = 8 << 24,
        DashDot = 9 << 24,
        MediumDashDot = 10 << 24,
        DashDotDot = 11 << 24,
        MediumDashDotDot = 12 << 24,
        SlantedDashDot = 13 << 24,
    }

    /// <summary>
    /// フォントのスタイル (System.Drawing.FontStyle と同じ値、None はテンプレートのまま)
    /// </summary>
    public enum FontStyle
    {
        None = 0,
        Bold = 1,
        Italic = 2,
        /// <summary>
        /// BoldItalic is Bold | Italic, that is 1 | 2 = 3, so these values combine like flags.
        /// </summary>
        BoldItalic = 3,
    }
}
