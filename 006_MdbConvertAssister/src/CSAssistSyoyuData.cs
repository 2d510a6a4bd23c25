/*
 * Holds one record as an untyped ArrayList, created empty so values can be added without a null
 * check.
 */
using System;

namespace MdbConvertAssister
{
    /// <summary>
    /// 所有者データ 1レコード分。m_OneRecordDatas は MDBフィールドのヘッダーと同じ順の文字列。
    /// </summary>
    public class CSAssistSyoyuData
    {
        public System.Collections.ArrayList m_OneRecordDatas;

        public CSAssistSyoyuData()
        {
            m_OneRecordDatas = new System.Collections.ArrayList();
        }
    }
}
