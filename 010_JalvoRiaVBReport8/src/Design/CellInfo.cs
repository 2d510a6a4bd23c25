/*
 * Holds one node of the design tree (a book, sheet, cell or section) with its position, value,
 * repetition, font, fill, borders and alignment, and with its child nodes. The PropertyDisplayName
 * attributes and CellInfoConverter let a property grid show each setting under its Japanese name.
 * Clone makes a deep copy of the whole subtree through binary serialization. It then walks the
 * copy and the original together and sets each copied node's data source to the original's, so
 * both trees refer to the same DataSet object.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// デザインのツリーの 1 項目 (ブック、シート、セル、セクション) の情報です。
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(CellInfoConverter))]
    public class CellInfo : ICloneable
    {
        string id = "";
        /// <summary>
        /// One of the InfoKind constants. It is hidden from the property grid because the editor
        /// uses it as a number.
        /// </summary>
        int infoKind;
        string sheetName = "";
        CellType cellType;
        CellPosition cellPosition = new CellPosition();
        CellValue cellValue = new CellValue();
        RepeatInfo repeatInfo = new RepeatInfo();
        FontInfo fontInfo = new FontInfo();
        PatternInfo patternInfo = new PatternInfo();
        BoxInfo boxInfo = new BoxInfo();
        BorderInfo lineLeft = new BorderInfo();
        BorderInfo lineTop = new BorderInfo();
        BorderInfo lineRight = new BorderInfo();
        BorderInfo lineBottom = new BorderInfo();
        BorderInfo lineLeftUp = new BorderInfo();
        BorderInfo lineRightUp = new BorderInfo();
        string format = "";
        /// <summary>
        /// These three start at Invalid rather than at their enums' first values.
        /// </summary>
        HorizontalAlignment horizontalAlignment = HorizontalAlignment.Invalid;
        VerticalAlignment verticalAlignment = VerticalAlignment.Invalid;
        Orientation orientation = Orientation.Invalid;
        bool wrapText;
        bool shrinkToFit;
        bool mergeCells;
        /// <summary>
        /// The list itself is exposed without a setter, so children are added and removed through
        /// it and the list is never replaced.
        /// </summary>
        List<CellInfo> cellInfoes = new List<CellInfo>();

        public CellInfo()
        {
            // Pattern_Invalid is the value marked as not to be set, so a new node leaves the
            // template's fill alone.
            patternInfo.PatternStyle = PatternStyle.Pattern_Invalid;
        }

        [PropertyDisplayName("ID")]
        public string ID { get { return id; } set { id = value; } }

        [Browsable(false)]
        public int InfoKind { get { return infoKind; } set { infoKind = value; } }

        [PropertyDisplayName("シート名")]
        public string SheetName { get { return sheetName; } set { sheetName = value; } }

        [PropertyDisplayName("セルの指定方法")]
        public CellType CellType { get { return cellType; } set { cellType = value; } }

        [PropertyDisplayName("セル位置")]
        public CellPosition CellPosition { get { return cellPosition; } set { cellPosition = value; } }

        [PropertyDisplayName("セルの値")]
        public CellValue CellValue { get { return cellValue; } set { cellValue = value; } }

        [PropertyDisplayName("繰返し")]
        public RepeatInfo RepeatInfo { get { return repeatInfo; } set { repeatInfo = value; } }

        [PropertyDisplayName("フォント")]
        public FontInfo FontInfo { get { return fontInfo; } set { fontInfo = value; } }

        [PropertyDisplayName("塗りつぶし")]
        public PatternInfo PatternInfo { get { return patternInfo; } set { patternInfo = value; } }

        [PropertyDisplayName("箱型罫線")]
        public BoxInfo BoxInfo { get { return boxInfo; } set { boxInfo = value; } }

        [PropertyDisplayName("左罫線")]
        public BorderInfo LineLeft { get { return lineLeft; } set { lineLeft = value; } }

        [PropertyDisplayName("上罫線")]
        public BorderInfo LineTop { get { return lineTop; } set { lineTop = value; } }

        [PropertyDisplayName("右罫線")]
        public BorderInfo LineRight { get { return lineRight; } set { lineRight = value; } }

        [PropertyDisplayName("下罫線")]
        public BorderInfo LineBottom { get { return lineBottom; } set { lineBottom = value; } }

        [PropertyDisplayName("斜線(左上から)")]
        public BorderInfo LineLeftUp { get { return lineLeftUp; } set { lineLeftUp = value; } }

        [PropertyDisplayName("斜線(右上から)")]
        public BorderInfo LineRightUp { get { return lineRightUp; } set { lineRightUp = value; } }

        [PropertyDisplayName("表示形式")]
        public string Format { get { return format; } set { format = value; } }

        [PropertyDisplayName("横位置")]
        public HorizontalAlignment HorizontalAlignment { get { return horizontalAlignment; } set { horizontalAlignment = value; } }

        [PropertyDisplayName("縦位置")]
        public VerticalAlignment VerticalAlignment { get { return verticalAlignment; } set { verticalAlignment = value; } }

        [PropertyDisplayName("文字の方向")]
        public Orientation Orientation { get { return orientation; } set { orientation = value; } }

        [PropertyDisplayName("折り返して全体を表示")]
        public bool WrapText { get { return wrapText; } set { wrapText = value; } }

        [PropertyDisplayName("縮小して全体を表示")]
        public bool ShrinkToFit { get { return shrinkToFit; } set { shrinkToFit = value; } }

        [PropertyDisplayName("セルを結合")]
        public bool MergeCells { get { return mergeCells; } set { mergeCells = value; } }

        /// <summary>子の項目</summary>
        [Browsable(false)]
        public List<CellInfo> CellInfoes { get { return cellInfoes; } }

        /// <summary>
        /// 子まで写した複製 (データセットは写さずに同じものを指します)
        /// </summary>
        public object Clone()
        {
            // The node and every child are written to memory and read back as new objects. The
            // stream is rewound first so that deserialization starts at its beginning.
            MemoryStream stream = new MemoryStream();
            new BinaryFormatter().Serialize(stream, this);
            stream.Position = 0;
            CellInfo cellInfo = (CellInfo)new BinaryFormatter().Deserialize(stream);
            // This runs only after deserialization, when the copy's children still match the
            // original's one for one.
            cellInfo.CopyDataSource(this);
            return cellInfo;
        }

        /// <summary>
        /// Walks the copy and the source in parallel by index. It relies on both trees having the
        /// same children in the same order, which holds right after Clone and may not hold after
        /// either tree is edited.
        /// </summary>
        void CopyDataSource(CellInfo source)
        {
            cellValue.DataSource = source.cellValue.DataSource;
            for (int i = 0; i < cellInfoes.Count; i++)
            {
                cellInfoes[i].CopyDataSource(source.cellInfoes[i]);
            }
        }

        /// <summary>この項目と子のすべてにデータセットを設定します</summary>
        internal void SetDataSource(System.Data.DataSet dataSet)
        {
            // Sets the same DataSet on every node of the subtree, depth first. Cells.LoadStream
            // calls this on the book node after loading a design.
            cellValue.DataSource = dataSet;
            foreach (CellInfo cellInfo in cellInfoes)
            {
                cellInfo.SetDataSource(dataSet);
            }
        }

        public override string ToString()
        {
            // Returns the ID, so wherever a node is turned into text it appears by its ID, and a
            // node with no ID shows as empty.
            return id;
        }
    }
}
