' Helpers that build paths for the settings file, the ffmpeg executable and the user's documents
' folder, plus age and month-length date helpers; no state is shared.
Imports Common

Public Module Utilitys
    Public Function GetIniFilePath() As String
        Dim fileNm = "Setting.ini"
        Return My.Application.Info.DirectoryPath & "\" & fileNm
    End Function

    Public Function GetZipExePath() As String
        Dim fileNm = "ffmpeg\bin\ffmpeg.exe"
        ' Fixed location on the C drive, whatever the install folder.
        Return "C:\" & fileNm
    End Function

    Public Function GetMyDocumenttFolderPath() As String
        Dim pth As String
        pth = System.Environment.GetFolderPath(
    System.Environment.SpecialFolder.Personal)
        'パス文字列の最後に"\"を付ける
        pth &= IO.Path.DirectorySeparatorChar
        ' The trailing separator lets callers append a file name directly.
        Return pth
    End Function

    Public Function GetAppPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Function GetNenrei(birthDay As Date, baseDate As Date) As Integer
        Return Utility.CalculateAge(birthDay, baseDate)
    End Function

    ''' <summary>
    ''' 年月をもとに、その年月の末日を取得します。
    ''' </summary>
    ''' <param name="ym">年月</param>
    ''' <returns>末日</returns>
    Public Function GetLastDay(ym As Integer) As Integer
        ' Only six-digit values pass, so 202402 continues while 20242 returns 0.
        If ym.ToString().Length <> 6 Then
            'YYYYMMでない場合エラー
            Return 0
        End If

        Dim firstDay As DateTime
        ' 202402 is formatted as 2024/02, then 2024/02/01 is parsed; an invalid month such as
        ' 202413 fails to parse and returns 0.
        If DateTime.TryParse(ym.ToString("0000/00") & "/01", firstDay) = False Then
            Return 0
        End If

        ' For 202402 this yields 29.
        Return DateTime.DaysInMonth(firstDay.Year, firstDay.Month)
    End Function
End Module
