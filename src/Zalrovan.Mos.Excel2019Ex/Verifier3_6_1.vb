' Checks column D of the 担当者別売上 sheet from row 5 to row 52. Each cell must match the answer in
' both formula and string value. Rows 5 to 51 are checked in a loop, and row 52, the total row, is
' checked after it with the same two comparisons. The first mismatch returns False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_6_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "担当者別売上"

    Protected Overrides Function VerifyInner() As Boolean
        ' No sheet-not-found guard here, and no answer index is looked up.
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)

        Dim columnX As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")

        ' The first row that fails either comparison ends the check.
        For rowY As Integer = 5 To 51
            '数式・文字列の獲得
            '結合してある部分のセルの場合,結合元の数式を獲得する.
            If Not Me.IsSameFormulaA1(workSheetIndex, rowY, columnX, Nothing, SheetIndexType.Answer) Then
                Return False
            End If

            ' IsSameString takes the sheet name rather than an index and compares the same cell
            ' after its formula has matched.
            If Not Me.IsSameString(TargetSheetName, rowY, columnX) Then
                Return False
            End If
        Next

        '集計 結合されている
        If Not Me.IsSameFormulaA1(workSheetIndex, 52, columnX, Nothing, SheetIndexType.Answer) Then
            ' Row 52 is the merged total row and gets the same formula comparison as the loop
            ' rows.
            Return False
        End If

        If Not Me.IsSameString(TargetSheetName, 52, columnX) Then
            ' The string comparison for the total row.
            Return False
        End If

        Return True
    End Function


End Class
