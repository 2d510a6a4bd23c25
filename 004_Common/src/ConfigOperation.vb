Imports System.Configuration
Imports System.IO
Imports System.Text

''' <summary>
''' 設定ファイル(app.config / INIファイル)の読み書きを行います。
''' </summary>
Public Class ConfigOperation

    ''' <summary>
    ''' app.config の appSettings から値を取得します。キーがなければ Nothing を返します。
    ''' </summary>
    ''' <param name="key">キー名</param>
    Public Shared Function AppConfigRead(ByVal key As String) As String
        ' ConfigurationManager.AppSettings gives Nothing for a key that is absent, so callers must
        ' test for Nothing rather than for "".
        Return ConfigurationManager.AppSettings(key)
    End Function

    ''' <summary>
    ''' INIファイルの [section] から key の値を取得します。ファイル・セクション・キーがなければ "" を返します。
    ''' </summary>
    ''' <param name="key">キー名</param>
    ''' <param name="section">セクション名</param>
    ''' <param name="path">INIファイルのパス</param>
    Public Shared Function IniFileRead(ByVal key As String, ByVal section As String, ByVal path As String) As String
        ' A missing file gives the same "" as a missing section or key, so callers cannot tell
        ' these cases apart.
        If Not File.Exists(path) Then
            Return ""
        End If
        Dim inSection As Boolean = False
        ' Lines are decoded with Encoding.Default, the system's ANSI code page, which is the same
        ' encoding IniFileWrite uses.
        For Each line As String In File.ReadAllLines(path, Encoding.Default)
            Dim trimmedLine As String = line.Trim()
            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                ' A header line switches inSection on or off. The name is compared without case
                ' and without surrounding spaces, so "[ frmb ]" matches "FrmB". If a section name
                ' appears more than once, every one of those sections is searched.
                inSection = String.Compare(trimmedLine.Substring(1, trimmedLine.Length - 2).Trim(), section, True) = 0
            ElseIf inSection AndAlso trimmedLine.IndexOf("="c) > 0 AndAlso String.Compare(trimmedLine.Substring(0, trimmedLine.IndexOf("="c)).Trim(), key, True) = 0 Then
                ' A line counts only when its "=" has at least one character before it (IndexOf >
                ' 0). The first matching key wins, and the value is everything after the first
                ' "=", trimmed, so "k = a=b" returns "a=b".
                Return trimmedLine.Substring(trimmedLine.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' INIファイルの [section] の key に値を書き込みます。ファイル・セクション・キーがなければ追加します。
    ''' </summary>
    ''' <param name="key">キー名</param>
    ''' <param name="section">セクション名</param>
    ''' <param name="value">書き込む値</param>
    ''' <param name="path">INIファイルのパス</param>
    Public Shared Sub IniFileWrite(ByVal key As String, ByVal section As String, ByVal value As String, ByVal path As String)
        Dim lines As New List(Of String)
        If File.Exists(path) Then
            lines.AddRange(File.ReadAllLines(path, Encoding.Default))
        End If
        ' insertIdx stays at -1 until the section is found. After that it points just past the
        ' header, then just past each non-blank line in the section. A new key therefore goes
        ' after the last entry and before any blank lines that end the section.
        Dim insertIdx As Integer = -1
        For i As Integer = 0 To lines.Count - 1
            Dim trimmedLine As String = lines(i).Trim()
            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                ' The first header after the target section ends the scan. Only the first matching
                ' section is ever searched or written.
                If insertIdx >= 0 Then
                    Exit For
                End If
                If String.Compare(trimmedLine.Substring(1, trimmedLine.Length - 2).Trim(), section, True) = 0 Then
                    insertIdx = i + 1
                End If
            ElseIf insertIdx >= 0 AndAlso trimmedLine.Length > 0 Then
                If trimmedLine.IndexOf("="c) > 0 AndAlso String.Compare(trimmedLine.Substring(0, trimmedLine.IndexOf("="c)).Trim(), key, True) = 0 Then
                    ' The old line is replaced with the key as the caller spelled it, so its
                    ' former case and spacing are lost. The whole file is rewritten at once.
                    lines(i) = key & "=" & value
                    File.WriteAllLines(path, lines, Encoding.Default)
                    Return
                End If
                insertIdx = i + 1
            End If
        Next
        ' With no such section, or no file at all, a header is appended at the end and the key
        ' goes right after it, giving "[section]" then "key=value".
        If insertIdx < 0 Then
            lines.Add("[" & section & "]")
            insertIdx = lines.Count
        End If
        lines.Insert(insertIdx, key & "=" & value)
        File.WriteAllLines(path, lines, Encoding.Default)
    End Sub

End Class
