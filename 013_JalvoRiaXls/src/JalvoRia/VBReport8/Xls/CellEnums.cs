namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Excel のカラーパレット番号
    /// </summary>
    /// <remarks>Palette entries 1 to 56 are xlColorIndexAutomatic + 8 to + 63.</remarks>
    public enum xlColor
    {
        xlColorIndexAutomatic = 0,
    }

    /// <summary>
    /// 罫線の種類 (ビット 24-27、下位 24 ビットは色)
    /// </summary>
    public enum BorderStyle
    {
        LineNone = 0,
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
    /// 塗りつぶしパターン (ビット 24-30、下位 24 ビットは色)
    /// </summary>
    public enum Pattern
    {
    }

    /// <summary>
    /// 罫線を引く位置 (0 は囲み罫線)
    /// </summary>
    public enum BoxType
    {
        Ltc = 1,
        Over,
        Under,
        Left,
        Right,
    }

    /// <summary>
    /// 横位置 (20 以上は配置 + 20、20 未満は左詰めのインデント)
    /// </summary>
    public enum HorizontalAlignment
    {
        Invalid = -1,
        General = 20,
        Left = 21,
        Center = 22,
        Right = 23,
        Fill = 24,
        Justify = 25,
        CenterAcrossSelection = 26,
        Distributed = 27,
    }

    /// <summary>
    /// 縦位置 (1 から)
    /// </summary>
    public enum VerticalAlignment
    {
        Invalid = -1,
        Top = 1,
        Center = 2,
        Bottom = 3,
        Justify = 4,
        Distributed = 5,
    }

    /// <summary>
    /// 文字の方向 (-90 から 90 の角度、または 101 から 103)
    /// </summary>
    public enum Orientation
    {
        Invalid = -1,
        Horizontal = 0,
    }

    /// <summary>
    /// 下線の種類
    /// </summary>
    public enum FontULine
    {
        None = 0,
    }

    /// <summary>
    /// セルのクリア方法
    /// </summary>
    public enum CellClearMode
    {
        All = 0,
        Format = 1,
    }
}
