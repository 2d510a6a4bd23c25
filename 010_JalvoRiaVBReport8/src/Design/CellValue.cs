/*
 * Describes what goes into a cell: a data type, a table and field name, and comment text for the
 * comment data type. It is marked serializable and shown in a property grid through
 * CellValueConverter.
 */
using System;
using System.ComponentModel;
using System.Data;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// セルに設定する値の情報を保持するクラスです。
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(CellValueConverter))]
    public class CellValue
    {
        DataType dataType;

        [DefaultValue(DataType.文字列)]
        [Description("セルに設定する値のデータ種別を設定します。")]
        [PropertyDisplayName("データ種別")]
        public DataType DataType
        {
            get { return dataType; }
            set { dataType = value; }
        }

        /// <summary>
        /// Hidden from the grid and backed by a NonSerialized field. After deserialization the
        /// field initializer does not run, so this returns null until it is set again.
        /// </summary>
        [Browsable(false)]
        public DataSet DataSource
        {
            get { return dataSet; }
            set { dataSet = value; }
        }

        /// <summary>
        /// The converter and editor are named by assembly-qualified strings, so System.Design is
        /// loaded only when a designer asks for them.
        /// </summary>
        [TypeConverter("System.Windows.Forms.Design.DataMemberFieldConverter, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [Editor("System.Windows.Forms.Design.DataMemberFieldEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", typeof(System.Drawing.Design.UITypeEditor))]
        [DefaultValue("")]
        [Description("テーブル名、フィールド名を設定します。")]
        [PropertyDisplayName("フィールド名")]
        public string DisplayMember
        {
            get { return displayMember; }
            set { displayMember = value; }
        }

        [DefaultValue("")]
        [Description("データ種別にコメントを指定した場合のセルに設定する内容を設定します。")]
        [PropertyDisplayName("コメント")]
        public string Comment
        {
            get { return comment; }
            set { comment = value; }
        }

        /// <summary>
        /// Returns the field name, which is empty until one is chosen, so the grid summary starts
        /// out blank.
        /// </summary>
        public override string ToString()
        {
            return DisplayMember;
        }

        [NonSerialized]
        DataSet dataSet = new DataSet();
        string displayMember = "";
        string comment = "";

        public CellValue()
        {
        }
    }
}
