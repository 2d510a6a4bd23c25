namespace JalvoRia.Xls
{
    /// <summary>
    /// セル属性 (XF の各項目を個別に保持します)
    /// </summary>
    /// <remarks>
    /// After Initialize every field is -1, which XlsBookData.GetXfor reads as "keep the value of
    /// the base attribute". A border line style of 0xFF sets "no line". The fields are the public
    /// CellAttrInfo's, which GetAttr hands out.
    /// </remarks>
    internal class CELLATTR : JalvoRia.VBReport8.CellAttrInfo
    {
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
