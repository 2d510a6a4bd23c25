/*
 * Groups the cell attributes into number format, font settings, fill pattern and colors, alignment
 * and text control, merge and lock state, and six line positions.
 */
namespace JalvoRia.Xls
{
    /// <summary>
    /// XlsCore が設定するセル属性の種類
    /// </summary>
    internal enum CellStyles
    {
        Format,
        FontName,
        FontPoint,
        FontColor,
        FontStyle,
        FontULine,
        Pattern,
        ForeColor,
        BackColor,
        HorizontalAlignment,
        VerticalAlignment,
        Orientation,
        WrapText,
        ShrinkToFit,
        MergeCells,
        Locked,
        LineTop,
        LineBottom,
        LineLeft,
        LineRight,
        LineLeftUp,
        LineRightUp,
    }
}
