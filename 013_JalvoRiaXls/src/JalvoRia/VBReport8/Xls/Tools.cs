using System;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// 共通の補助関数
    /// </summary>
    public static class Tools
    {
        /// <summary>
        /// フォルダ内の使われていないファイル名を作ります
        /// </summary>
        public static void GetRandomFileName(string path, string prefix, string extension, out string fileName)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// 表示形式からデータ型を求めます
        /// </summary>
        public static int GetDataType(string format, int dataType)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// フォントの標準の行の高さ (ポイント) を求めます
        /// </summary>
        public static double GetDefaultRowHeight(string fontName, double fontPoint)
        {
            throw new NotImplementedException();
        }
    }
}
