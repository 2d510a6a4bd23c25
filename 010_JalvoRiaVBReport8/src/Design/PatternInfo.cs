/*
 * Holds a cell fill: a pattern style with a foreground and a background color. Each color exists
 * both as a free Color and as an xlColor constant, and all are exposed as serializable grid
 * properties through PatternInfoConverter.
 */
using System;
using System.ComponentModel;
using System.Drawing;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// 塗りつぶしの装飾情報を保持するクラスです。
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(PatternInfoConverter))]
    public class PatternInfo
    {
        /// <summary>
        /// None of these fields has an initializer. A new PatternInfo therefore starts at
        /// default(PatternStyle), Color.Empty for both colors and default(xlColor) for both
        /// constants.
        /// </summary>
        PatternStyle patternStyle;
        Color foreColor;
        Color backColor;
        xlColor fixedForeColor;
        xlColor fixedBackColor;

        [Description("パターンの種別を設定します。")]
        [PropertyDisplayName("パターンの種別")]
        public PatternStyle PatternStyle
        {
            get { return patternStyle; }
            set { patternStyle = value; }
        }

        [Description("セルの前景色を設定します。\nxls 形式では使用しません。\n「セルの前景色(定数)」の設定値が優先されます。")]
        [PropertyDisplayName("セルの前景色")]
        public Color ForeColor
        {
            get { return foreColor; }
            set { foreColor = value; }
        }

        [Description("セルの背景色を設定します。\nxls 形式では使用しません。\n「セルの背景色(定数)」の設定値が優先されます。")]
        [PropertyDisplayName("セルの背景色")]
        public Color BackColor
        {
            get { return backColor; }
            set { backColor = value; }
        }

        [Description("セルの前景色(定数)を設定します。")]
        [PropertyDisplayName("セルの前景色(定数)")]
        public xlColor FixedForeColor
        {
            get { return fixedForeColor; }
            set { fixedForeColor = value; }
        }

        [Description("セルの背景色(定数)を設定します。")]
        [PropertyDisplayName("セルの背景色(定数)")]
        public xlColor FixedBackColor
        {
            get { return fixedBackColor; }
            set { fixedBackColor = value; }
        }

        /// <summary>
        /// The grid summary is just the pattern style's name, so the colors never appear in it.
        /// </summary>
        public override string ToString()
        {
            return patternStyle.ToString();
        }

        public PatternInfo()
        {
        }
    }
}
