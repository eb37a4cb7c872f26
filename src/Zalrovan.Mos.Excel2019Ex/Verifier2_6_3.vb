' Checks formulas and their values on the member-count sheet for columns D to F and rows 5 to 7,
' nine cells in all. Each cell must match the answer first in its formula and then in the value it
' returns.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパート問題 2.6.3 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_6_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 対象のシート名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetSheetName As String = "会員登録数"

    ' OK例、NG例
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim cols() As String = {"D", "E", "F"}
        For Each columnName As String In cols
            Dim column As Integer = SpreadsheetDocument.GetColumnNumberFromLetter(columnName)
            For index As Integer = 5 To 7
                If (Not Me.IsSameFormulaA1(sheetIndex, index, column, Nothing, AbstractSpreadsheetVerifier.SheetIndexType.Index)) Then
                    ' 数式が一致しない場合エラー
                    Return False
                End If
                ' The value is looked up by sheet name, while the formula check above uses the
                ' index.
                If (Not Me.IsSameString(TargetSheetName, index, column)) Then
                    ' 数式が返す値が一致しない場合エラー
                    Return False
                End If
            Next
        Next
        Return True
    End Function

End Class
