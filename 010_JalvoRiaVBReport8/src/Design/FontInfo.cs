/*
 * Holds a font for a cell together with a separate style, an underline setting and an Apply
 * switch. Setting Font, FontStyle or FontULine turns Apply on, and ToString reports the font name
 * only when there is something to apply.
 */
using System;
using System.ComponentModel;
using System.Drawing;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// 文字の装飾情報を保持するクラスです。
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(FontInfoConverter))]
    public class FontInfo
    {
        Font cellFont;
        FontStyle fontStyle;
        FontULine fontULine;
        bool apply;

        [Description("セルのフォントを設定します。\nフォント名とサイズのみが適用されます。")]
        [PropertyDisplayName("セルのフォント")]
        public Font Font
        {
            get { return cellFont; }
            set
            {
                // The value must not be null, because Bold and Italic are read right after
                // assignment. The style is taken from the font only when it is bold or italic. A
                // regular font leaves fontStyle unchanged, so a Bold style survives switching to a
                // plain font.
                cellFont = value;
                if (cellFont.Bold && cellFont.Italic)
                {
                    fontStyle = JalvoRia.VBReport8.Design.FontStyle.BoldItalic;
                }
                else if (cellFont.Bold)
                {
                    fontStyle = JalvoRia.VBReport8.Design.FontStyle.Bold;
                }
                else if (cellFont.Italic)
                {
                    fontStyle = JalvoRia.VBReport8.Design.FontStyle.Italic;
                }
                apply = true;
            }
        }

        [Description("フォントのスタイルを設定します。")]
        [PropertyDisplayName("フォントのスタイル")]
        public FontStyle FontStyle
        {
            get { return fontStyle; }
            set
            {
                // Setting the style alone also turns Apply on, even if no Font has been assigned
                // yet.
                fontStyle = value;
                apply = true;
            }
        }

        [Description("フォントの下線のスタイルを設定します。")]
        [PropertyDisplayName("フォントの下線")]
        public FontULine FontULine
        {
            get { return fontULine; }
            set
            {
                fontULine = value;
                apply = true;
            }
        }

        [Description("設定したフォントを適用するかどうかを設定します。")]
        [PropertyDisplayName("フォントの適用")]
        public bool Apply
        {
            get { return apply; }
            // Assigning Apply directly is the only way to turn it off, since the other setters
            // only ever set it to true.
            set { apply = value; }
        }

        public override string ToString()
        {
            // Apply may be true before any Font is assigned, while cellFont is still null.
            if (!apply || cellFont == null)
            {
                return "設定しない";
            }
            return cellFont.Name.ToString();
        }

        public FontInfo()
        {
        }
    }
}
