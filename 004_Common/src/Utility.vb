''' <summary>
''' 共通関数
''' </summary>
Public Class Utility

    ''' <summary>
    ''' 基準日時点の年齢を計算します。誕生日の前日までは前の年齢です。
    ''' </summary>
    ''' <param name="birthDay">生年月日</param>
    ''' <param name="baseDate">基準日</param>
    ''' <returns>年齢</returns>
    Public Shared Function CalculateAge(ByVal birthDay As Date, ByVal baseDate As Date) As Integer
        Dim birth As Integer = birthDay.Year * 10000 + birthDay.Month * 100 + birthDay.Day
        Dim base As Integer = baseDate.Year * 10000 + baseDate.Month * 100 + baseDate.Day
        Return (base - birth) \ 10000
    End Function

End Class
