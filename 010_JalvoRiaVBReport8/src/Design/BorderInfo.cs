/*
 * Holds how a cell border is drawn, as plain serializable properties: a line style, a free Color
 * and an xlColor constant. The attached type converters show these in a property grid, and BoxInfo
 * adds a box type on top of the same data.
 */
using System;
using System.ComponentModel;
using System.Drawing;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// 罫線の装飾情報を保持するクラスです。
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(BorderInfoConverter))]
    public class BorderInfo
    {
        /// <summary>
        /// Protected so that BoxInfo can reach the colors directly. With no initializer, the colors
        /// start at Color.Empty and default(xlColor).
        /// </summary>
        protected Color borderColor;
        protected xlColor fixedBorderColor;

        [Description("罫線の種別を設定します。")]
        [PropertyDisplayName("罫線の種別")]
        public BorderStyle BorderStyle
        {
            get { return borderStyle; }
            set { borderStyle = value; }
        }

        [Description("罫線の色を設定します。")]
        [PropertyDisplayName("罫線の色")]
        public Color BorderColor
        {
            get { return borderColor; }
            set { borderColor = value; }
        }

        [Description("罫線の色(定数)を設定します。")]
        [PropertyDisplayName("罫線の色(定数)")]
        public xlColor FixedBorderColor
        {
            get { return fixedBorderColor; }
            set { fixedBorderColor = value; }
        }

        /// <summary>
        /// The grid summary shows only the line style's name, so two borders that differ only in
        /// color display the same text.
        /// </summary>
        public override string ToString()
        {
            return borderStyle.ToString();
        }

        /// <summary>
        /// A new border starts explicitly at 設定しない, and ToString reports that value until a style
        /// is chosen.
        /// </summary>
        protected BorderStyle borderStyle = JalvoRia.VBReport8.Design.BorderStyle.設定しない;

        public BorderInfo()
        {
        }
    }

    /// <summary>
    /// 箱型罫線の装飾情報を保持するクラスです。
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(BoxInfoConverter))]
    public class BoxInfo : BorderInfo
    {
        BoxType boxType;

        [Description("箱型罫線の種別を設定します。")]
        [PropertyDisplayName("箱型罫線の種別")]
        public BoxType BoxType
        {
            get { return boxType; }
            set { boxType = value; }
        }

        public override string ToString()
        {
            return borderStyle.ToString();
        }

        public BoxInfo()
        {
        }
    }
}
