/*
 * Holds plain data for drawn shapes. SHAPEDATA keeps one shape's line, fill, arrow, gradient and
 * text-margin attributes, SHAPEPOSITION its client anchor, and TEXTBOXINFO a text box's TXO
 * settings together with its text and run arrays. SHAPEDATA and TEXTBOXINFO each have an Init that
 * resets an instance to a fixed starting state, so one object can be reused for the next shape
 * without values carrying over.
 */
using System;
using System.Drawing;

namespace JalvoRia.Xls
{
    /// <summary>
    /// 図形の属性 (MSODRAWING の OPT から読み取った値)
    /// </summary>
    /// <remarks>Colours are as GetPaletteRGB returns them; UInt32.MaxValue means no line.</remarks>
    public class SHAPEDATA
    {
        public int figureNo;
        public string name;
        public bool isOle;
        public bool isTextBox;
        public int blipNo;
        public string fileName;
        public int angle;
        public ushort arrowDirect;
        public int yellowPoint1;
        public int yellowPoint2;
        public uint lineColor;
        public uint lineForeColor;
        public uint lineBackColor;
        public ushort lineDash;
        public ushort lineStyle;
        public int lineWidth;
        public short linePattern;
        public ushort arrowStyleS;
        public ushort arrowStyleE;
        public int arrowSizeS;
        public int arrowSizeE;
        public bool isNoFill;
        public bool isHalfCls;
        public ushort fillEffect;
        public int colorType;
        public uint foreColor;
        public uint backColor;
        public uint fillColor;
        public uint gradForeColor;
        public uint gradBackColor;
        public ushort gradation;
        public int variation;
        public ushort fixedType;
        public short patternNo;
        public short textureNo;
        /// <summary>
        /// Holds four margins rather than a rectangle: X is left, Y top, Width right and Height
        /// bottom, as Init fills it.
        /// </summary>
        public Rectangle textMargin;

        /// <summary>
        /// 既定値 ([MS-ODRAW] の OPT の既定値) に戻します
        /// </summary>
        /// <param name="type">図形グループの種類 (0 はグループ)</param>
        public void Init(int type)
        {
            figureNo = 0;
            name = "";
            isOle = false;
            isTextBox = false;
            blipNo = 0;
            fileName = "";
            angle = 0;
            arrowDirect = 0;
            yellowPoint1 = yellowPoint2 = -1;
            // The line colours start black and the line background white.
            lineColor = lineForeColor = 0x00000000;
            lineBackColor = 0x00FFFFFF;
            lineDash = 0;
            lineStyle = 0;
            // 9525 EMU is 0.75 pt, at 12700 EMU per point.
            lineWidth = 9525;
            linePattern = 0;
            arrowStyleS = arrowStyleE = 0;
            arrowSizeS = arrowSizeE = 0;
            isNoFill = false;
            isHalfCls = false;
            fillEffect = 0;
            colorType = 0;
            // All fill and gradient colours start as 0x00FFFFFF, which is white.
            foreColor = fillColor = 0x00FFFFFF;
            backColor = 0x00FFFFFF;
            gradForeColor = gradBackColor = 0x00FFFFFF;
            gradation = 0;
            variation = 0;
            fixedType = 0;
            patternNo = textureNo = 0;
            // Text margins in 1/100 mm: 0.25 cm left and right, 0.13 cm top and bottom.
            textMargin = new Rectangle(25, 13, 25, 13);
        }
    }

    /// <summary>
    /// 図形の位置 (クライアントアンカー: 列・行とそのオフセット)
    /// </summary>
    public class SHAPEPOSITION
    {
        public ushort sx;
        public ushort sxh;
        public ushort sy;
        public ushort syv;
        public ushort ex;
        public ushort exh;
        public ushort ey;
        public ushort eyv;
    }

    /// <summary>
    /// テキストボックスの内容 (TXO とその CONTINUE)
    /// </summary>
    public class TEXTBOXINFO
    {
        /// <summary>
        /// TXO の設定
        /// </summary>
        public class TextBox
        {
            public short alcH;
            public short alcV;
            public bool isSpace;
            public short rot;
            /// <summary>文字列のバイト数</summary>
            public uint cch;
            /// <summary>書式の数</summary>
            public short cbRuns;
        }

        /// <summary>
        /// 文字列と書式
        /// </summary>
        public class TextData
        {
            public string s;
            public short[] first;
            public short[] fntNo;
        }

        public TextBox textBox;
        public TextData textData;

        /// <summary>
        /// Replaces both parts with fresh objects, so earlier text and settings are dropped; s
        /// starts empty rather than null, while first and fntNo stay null and the TextBox numbers
        /// are zero.
        /// </summary>
        public void Init()
        {
            textBox = new TextBox();
            textData = new TextData();
            textData.s = "";
        }
    }
}
