/*
 * Holds how a page or detail block repeats: a direction, a count, a step length, a condition and a
 * comment. These are exposed as serializable grid properties, and the DefaultValue attributes let
 * the grid tell changed values from defaults and offer a reset.
 */
using System;
using System.ComponentModel;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// ページまたは明細の繰返し情報を保持するクラスです。
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(RepeatInfoConverter))]
    public class RepeatInfo
    {
        RepeatType repeatType;
        RepeatCondition repeatCondition;

        [DefaultValue(RepeatType.なし)]
        [Description("ページまたは明細の繰返し方向を指定します。")]
        [PropertyDisplayName("繰返し指定")]
        public RepeatType RepeatType
        {
            get { return repeatType; }
            set { repeatType = value; }
        }

        [DefaultValue(1)]
        [Description("ページまたは明細の繰返し回数を指定します。")]
        [PropertyDisplayName("繰返し回数")]
        public int RepeatTimes
        {
            get { return repeatTimes; }
            set { repeatTimes = value; }
        }

        [DefaultValue(1)]
        [Description("ページまたは明細の繰返し間隔を指定します。\n1 行間隔なら 1、2 行間隔なら 2 を設定します。")]
        [PropertyDisplayName("繰返し間隔")]
        public int RepeatLength
        {
            get { return repeatLength; }
            set { repeatLength = value; }
        }

        [DefaultValue(RepeatCondition.回数指定)]
        [Description("ページまたは明細の繰返し条件を指定します。")]
        [PropertyDisplayName("繰返し条件")]
        public RepeatCondition RepeatCondition
        {
            get { return repeatCondition; }
            set { repeatCondition = value; }
        }

        [DefaultValue("")]
        [Description("コメントを指定します。")]
        [PropertyDisplayName("コメント")]
        public string Comment
        {
            get { return comment; }
            set { comment = value; }
        }

        /// <summary>
        /// Reports only whether repetition is on. Any RepeatType other than なし shows as あり.
        /// </summary>
        public override string ToString()
        {
            string text = "あり";
            if (repeatType == RepeatType.なし)
            {
                text = "なし";
            }
            return text;
        }

        /// <summary>
        /// These initializers match the DefaultValue(1) attributes on RepeatTimes and RepeatLength.
        /// The setters store any int unchecked, so zero or negative values pass through to whatever
        /// reads them.
        /// </summary>
        int repeatTimes = 1;
        int repeatLength = 1;
        string comment = "";

        public RepeatInfo()
        {
        }
    }
}
