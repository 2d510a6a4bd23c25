using System;
using System.IO;
using JalvoRia.VBReport8;
using System.Net.Sockets;

namespace JalvoRia.VBReport8
{
    #region Delegate
    /// <summary>
    /// VBReport 진행되는 상태와 현재 위치는 이벤트로 알려준다.<br></br>
    /// Callback 함수의 프로토타입을 간단하게 Delegate 틀로 정의
    /// </summary>
    /// <param name="sender">VBReport 인스턴스</param>
    /// <param name="e">현재 상태에 대한 ReportProgressEventArgs 인스턴스</param>
    public delegate void ReportProgressEventHandler(object sender, ReportProgressEventArgs e);
    #endregion
    #region ReportType
    /// <summary>리포트의 형태에 대한 구조체</summary>
    public enum ReportType
    {
        /// <summary>실제 엑셀 파일을 기본으로 쓰는 리포팅 방식</summary>
        File,
        /// <summary>Excel 파일을 new 명령으로 생성.</summary>
        Create,
        /// <summary>
        /// Members get implicit values from 0 (File) in declaration order, and default(ReportType)
        /// is File; add new members at the end so existing numbers stay.
        /// </summary>
        Embed,
        Stream,
        /// <summary>デザイン: 1 件 1 ページの単票</summary>
        SimpleGrid,
        /// <summary>デザイン: ヘッダー・明細・フッターのセクションレポート</summary>
        SectionReport
    }
    #endregion 
}
