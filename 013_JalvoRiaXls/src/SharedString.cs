using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// 共有文字列テーブル (SST / EXTSST)
    /// </summary>
    internal class SharedString
    {
        /// <summary>文字列を参照するセルの数 (SST の cstTotal)</summary>
        internal uint cellCount;
        /// <summary>文字列の数 (SST の cstUnique)</summary>
        internal uint stringCount;
        /// <summary>最後に WriteString した文字列の番号</summary>
        internal uint stringNo;
        /// <summary>読み込んだときの文字列の数</summary>
        internal uint orgStringCount;
        internal byte[] blockBuffer = new byte[8224];
        internal int blockPos;
        internal short sstBucketSize = 8;
        internal uint absPos;
        internal bool isHeader = true;
        internal bool isMemorySharedStringChange = true;
        /// <summary>読み込んだ SST と CONTINUE のデータ (BlockAreaCopy に渡されたまま)</summary>
        internal XlsList sharedStrings = new XlsList();
        /// <summary>読込み後に追加した文字列</summary>
        internal XlsList memorySharedStrings = new XlsList();

        internal void BlockAreaCopy(byte[] bytes, int len)
        {
            throw new NotImplementedException();
        }

        internal bool Set_sst(byte[] bytes)
        {
            throw new NotImplementedException();
        }

        internal void SetSharedString()
        {
            throw new NotImplementedException();
        }

        internal string GetString(int index)
        {
            throw new NotImplementedException();
        }

        internal void WriteString(string s)
        {
            throw new NotImplementedException();
        }
    }
}
