/*
 * Holds grouping flags, two sets of four UInt32 coordinates, a type, a copy flag, and size and
 * maximum values for a shape group. Init resets every field to zero or false, including
 * groupLength, so after a reset groupLength is 0 rather than the -1 its comment describes.
 */
using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// SHAPEGROUP クラス
    /// </summary>
    internal class SHAPEGROUP
    {
        #region  [Dim]
        internal bool isGroup;                  //true:グループ
        internal bool isGroupFirst;             //true:始め boolエント
        internal UInt32 sx;
        internal UInt32 sy;
        internal UInt32 ex;
        internal UInt32 ey;
        internal UInt32 wsx;
        internal UInt32 wsy;
        internal UInt32 wex;
        internal UInt32 wey;
        internal Int32 groupLength;             //-1 は オーバー
        internal Int32 type;                    //0:フリーハンド
        internal bool isCopy;
        internal Int32 width;                   // groupLength != -1 有効
        internal Int32 height;                  // groupLength != -1 有効
        internal Int16 maxY;                   // groupLength != -1 有効
        internal Int16 maxX;                   // groupLength != -1 有効
        #endregion

        #region  [Public  メソッド]
        internal void Init()
        {
            isGroup = isGroupFirst = isCopy = false;
            sx = sy = ex = ey = wsx = wsy = wex = wey = 0;
            groupLength = type = width = height = 0;
            maxX = maxY = 0;
        }
        #endregion
    }
}
