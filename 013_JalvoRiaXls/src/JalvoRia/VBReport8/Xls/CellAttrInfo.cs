/*
 * A plain holder for one cell format, in which every field is a short. It has no behaviour, so the
 * meaning and range of each value are set by the code that fills it and reads it.
 */
namespace JalvoRia.VBReport8
{
    /// <summary>
    /// セル属性 (XF) の内容
    /// </summary>
    public class CellAttrInfo
    {
        public short ifnt;
        public short ifmt;
        public short alc;
        public short fWrap;
        public short alcV;
        public short trot;
        public short cIndent;
        public short fShrinkToFit;
        public short fMergeCell;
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
        public short fls;
        public short icvFore;
        public short icvBack;
        public short fLocked;
        public short fHidden;
    }
}
