' Applies the same per-row check as the other sheet-name verifiers, to column D rows 4 through 18
' of its own target sheet: each cell must hold a formula and pass a string check against the
' sheet-name constant.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_6_5 : Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "受験者名簿"

    ''' <summary>
    ''' シート名にワークシートの名前が入るように変更する
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)

        Dim Columnindex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")

        ' Covers 15 cells, from D4 to D18; the first failure returns False.
        For rowindex = 4 To 18
            '数式が存在すること
            If Not IsSameFormulaA1(workSheetIndex, rowindex, Columnindex, Nothing, AbstractSpreadsheetVerifier.SheetIndexType.Work) Then
                Return False
            End If

            'シート名が一致しているか確認
            If Not IsSameString(TargetSheetName, rowindex, Columnindex) Then
                Return False
            End If

        Next

        Return True

    End Function
End Class
