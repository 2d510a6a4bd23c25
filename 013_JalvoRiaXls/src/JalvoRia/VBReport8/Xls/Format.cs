using System;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Excel の表示形式による値の書式設定
    /// </summary>
    public static class Format
    {
        /// <summary>
        /// 値を表示形式に従って文字列にします
        /// </summary>
        public static string FormatString(string source, double value, string format, int formatNo, ref int fontColor, ref bool isDateTime, bool formatMode)
        {
            throw new NotImplementedException();
        }
    }
}
