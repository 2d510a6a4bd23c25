namespace JalvoRia.VBReport8
{
    /// <summary>
    /// 図形・テキストボックス・画像の描画属性
    /// </summary>
    /// <remarks>0xFFFF in the arrow and text alignment fields means "not set".</remarks>
    public class DrawValue
    {
        public uint lineColor;
        public ushort lineStyle;
        public uint lineWeight;
        public ushort lineDash;
        public bool isNoFill;
        public ushort arrowStyleS;
        public ushort arrowStyleE;
        public ushort arrowSizeS;
        public ushort arrowSizeE;
        public uint fillColor;
        public string fontName;
        /// <summary>フォントサイズ (1/100 ポイント)</summary>
        public int fontPoint;
        public int fontColor;
        public int fontStyle;
        public int fontULine;
        public ushort textAlign;
        public ushort textAnchor;
        public ushort textVertical;
    }
}
