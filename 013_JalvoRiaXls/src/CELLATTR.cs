namespace JalvoRia.Xls
{
    /// <summary>
    /// セル属性 (XF の各項目を個別に保持します)
    /// </summary>
    /// <remarks>
    /// After Initialize every field is -1, which XlsBookData.GetXfor reads as "keep the value of
    /// the base attribute". A border line style of 0xFF sets "no line".
    /// </remarks>
    internal class CELLATTR
    {
        internal short ifnt;
        internal short ifmt;
        internal short alc;
        internal short fWrap;
        internal short alcV;
        internal short trot;
        internal short cIndent;
        internal short fShrinkToFit;
        internal short fMergeCell;
        internal short dgTop;
        internal short dgBottom;
        internal short dgLeft;
        internal short dgRight;
        internal short dgDiag;
        internal short icvTop;
        internal short icvBottom;
        internal short icvLeft;
        internal short icvRight;
        internal short icvDiag;
        internal short grbitDiag;
        internal short fls;
        internal short icvFore;
        internal short icvBack;
        internal short fLocked;
        internal short fHidden;

        internal CELLATTR Clone()
        {
            return (CELLATTR)MemberwiseClone();
        }

        /// <summary>
        /// すべての項目を「変更しない」(-1) にします
        /// </summary>
        internal void Initialize()
        {
            ifnt = ifmt = alc = fWrap = alcV = trot = cIndent = fShrinkToFit = fMergeCell = -1;
            dgTop = dgBottom = dgLeft = dgRight = dgDiag = -1;
            icvTop = icvBottom = icvLeft = icvRight = icvDiag = grbitDiag = -1;
            fls = icvFore = icvBack = fLocked = fHidden = -1;
        }
    }
}
