/*
 * Plain data for conditional formats. A ConditionalFormatting holds one range and its rules. Each
 * rule holds its type, operator, formulas, a priority and a Formatting with the format fields for
 * that rule.
 */
using System.Collections.Generic;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// 条件付き書式 (CONDFMT と その CF レコード)
    /// </summary>
    public class ConditionalFormatting
    {
        public CellPosition cellPosition;
        /// <summary>
        /// The rule list starts empty rather than null, so rules can be added straight away.
        /// </summary>
        public List<ConditionalFormattingRule> cfRules = new List<ConditionalFormattingRule>();
    }

    /// <summary>
    /// 条件付き書式の条件 (CF レコード)
    /// </summary>
    public class ConditionalFormattingRule
    {
        public int type;
        public int _operator;
        public string[] formula;
        public Formatting dxf;
        /// <summary>
        /// formula and dxf have no default and stay null until they are set.
        /// </summary>
        public int priority;
    }

    /// <summary>
    /// 条件付き書式の書式
    /// </summary>
    public class Formatting
    {
        public short ifmt;
        public short fLocked;
        public short fHidden;
        public short fls;
        public short icvFore;
        public short icvBack;
        public short dgTop;
        public short dgBottom;
        public short dgLeft;
        public short dgRight;
        public short dgDiag;
        public short icvTop;
        public short icvBottom;
        public short icvLeft;
        public short icvRight;
        public short icvDiag;
        public short grbitDiag;
        public short alc;
        public short alcV;
        public short fWrap;
        public short trot;
        public short cIndent;
        public int i;
        public int b;
        public int u;
        public int strike;
        public uint indexed;
    }
}
