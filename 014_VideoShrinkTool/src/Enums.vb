Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' An unassigned EditMode holds 0, which matches no member because its values start at 1; an
''' unassigned CalcRound holds 0, which is roundUp. Both enums can be named without the Enums
''' prefix.
''' </summary>
Public Module Enums
    ''' <summary>
    ''' 計算済み端数処理の種類を表す列挙子です。
    ''' </summary>
    Public Enum CalcRound
        ''' <summary>
        ''' 0. 小数点以下端数切り上げ。
        ''' </summary>
        roundUp = 0
        ''' <summary>
        ''' 1. 四捨五入。
        ''' </summary>
        round = 1
        ''' <summary>
        ''' 2. 小数点以下端数切り捨て。
        ''' </summary>
        roundDown = 2
    End Enum

    ''' <summary>
    ''' 編集モードを表す列挙子です。
    ''' </summary>
    Public Enum EditMode
        ''' <summary>
        ''' データ追加モード。
        ''' </summary>
        addData = 1
        ''' <summary>
        ''' データコピー追加モード。
        ''' </summary>
        copyAddData = 2
        ''' <summary>
        ''' データ編集モード。
        ''' </summary>
        editData = 3
        ''' <summary>
        ''' データ削除モード。
        ''' </summary>
        deleteData = 4
        ''' <summary>
        ''' データ表示モード。
        ''' </summary>
        showData = 5
    End Enum
End Module
