using System;
using System.Drawing;

namespace JalvoRia.Xls
{
    /// <summary>
    /// IMAGEPROPERTIES クラス
    /// </summary>
    public class IMAGEPROPERTIES
    {
        #region  [Dim]
        /// <summary>
        /// オブジェクトの種類
        /// </summary>
        public bool isOle;
        
        /// <summary>
        /// 単色時の色
        /// </summary>
        public UInt32 foreColor;
        
        /// <summary>
        /// 半透明
        /// </summary>
        public bool halfTrans;
        
        /// <summary>
        /// 塗りつぶし
        /// </summary>
        public bool isNoFill;
        
        /// <summary>
        /// 線種
        /// </summary>
        public UInt16 lineStyle;
        
        /// <summary>
        /// 矢印スタイル(始点)
        /// </summary>
        public UInt16 arrowStyleS;
        
        /// <summary>
        /// 矢印スタイル(終点)
        /// </summary>
        public UInt16 arrowStyleE;
        
        /// <summary>
        /// 矢印サイズ(始点)
        /// </summary>
        public UInt16 arrowSizeS;
        
        /// <summary>
        /// 矢印サイズ(終点)
        /// </summary>
        public UInt16 arrowSizeE;
        
        /// <summary>
        /// 線の種類
        /// </summary>
        public UInt16 lineDash;
        
        /// <summary>
        /// 文字の回転
        /// </summary>
        public Int32 wmfMode;
        
        /// <summary>
        /// 枠の回転
        /// </summary>
        public UInt16 angle = 0xffff;
        
        /// <summary>
        /// 文字の余白
        /// </summary>
        public Rectangle margin = new Rectangle(5, 0, 5, 0);    //left,top,right,bottom
        
        /// <summary>
        /// 調整ハンドル①
        /// </summary>
        public UInt32 yellowPoint = 0xFFFFFFFF;
        
        /// <summary>
        /// 調整ハンドル②
        /// </summary>
        public UInt32 yellowPoint2 = 0xFFFFFFFF;
        
        /// <summary>
        /// フィルタイプ
        /// </summary>
        public UInt16 fillEffect = 0xFFFF;
        
        /// <summary>
        /// 2色目の色
        /// </summary>
        public UInt32 backColor = 0x08000041;
        
        /// <summary>
        /// フィル模様
        /// </summary>
        public UInt16 patternNo = 0xFFFF;
        
        /// <summary>
        /// グラデーションスタイル
        /// </summary>
        public UInt16 gradation = 0xFFFF;

        /// <summary>
        /// グラデーション種類
        /// </summary>
        public UInt32 variation = 0xffffffff;

        /// <summary>
        /// グラデーションパターン
        /// </summary>
        public UInt16 fixedType = 0xFFFF;    //3in1(gradation,patternNo,variation)

        /// <summary>
        /// 色選択方法
        /// </summary>
        public UInt32 colorType = 0xFFFFFFFF;
        
        /// <summary>
        /// 線の色
        /// </summary>
        public UInt32 lineForeColor = 0x08000040;
        
        /// <summary>
        /// 線の背景色
        /// </summary>
        public UInt32 lineBackColor = 0x08000041;
        
        /// <summary>
        /// 線種
        /// </summary>
        public UInt16 linePattern = 0xffff;
        
        /// <summary>
        /// 線の太さ
        /// </summary>
        public UInt32 lineWidth = 9525;
        
        public string bitmapFile = "";
        
        /// <summary>
        /// 文字の位置
        /// </summary>
        public IMAGEPOSITION pos = new IMAGEPOSITION();

        /// <summary>
        /// 表示文字列
        /// </summary>
        public string textBoxStr = "";
        
        public UInt32 grfPersistent;

        public UInt16 textFontNo;
        
        public UInt16 textGrbit;
        
        /// <summary>
        /// 文字列の回転
        /// </summary>
        public UInt16 text_rot;

        /// <summary>
        /// メタファイルの境界長方体
        /// </summary>
        public Rectangle wmfBounds = new Rectangle(0, 0, 32, 32);

        /// <summary>
        /// メフタファイルのサイズ
        /// </summary>
        public Point wmfSize = new Point(295359, 295310);      //log
        #endregion
    }
}
