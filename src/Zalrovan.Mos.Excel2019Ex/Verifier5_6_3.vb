' Checks that each cell in column E, rows 5 through 19, of the target sheet holds a formula and
' passes a string check against the sheet-name constant. The mistake path instead compares cells
' E20 and F19 between the work and answer documents, checking both the formula and the string at
' each cell.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_6_3 : Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "実技試験2"

    ''' <summary>
    ''' シート名にワークシートの名前が入るように変更する
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)

        ' The letter is turned into a column number because the main loop uses the numeric
        ' overloads of the helpers.
        Dim Columnindex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("E")

        ' Covers 15 cells, from E5 to E19 inclusive; the first failing row ends the check with
        ' False.
        For rowindex = 5 To 19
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


    ''' <summary>
    ''' ミスした時
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        '作成者が入力したシートがあるか
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        ' E20 lies one row past the range that VerifyInner checks, so this path looks at where a
        ' formula was placed outside it.
        If Not IsSameFormulaA1(workSheetIndex, 20, "E", answerSheetIndex, Nothing) Then
            Return False
        End If

        'シート名が一致しているか確認
        If Not IsSameString(workSheetIndex, answerSheetIndex, 20, "E", AbstractSpreadsheetVerifier.SheetIndexType.Work) Then
            Return False
        End If


        ' F19 is the cell to the right of the last row of the main range.
        If Not IsSameFormulaA1(workSheetIndex, 19, "F", answerSheetIndex, Nothing) Then
            Return False
        End If

        'シート名が一致しているか確認
        If Not IsSameString(workSheetIndex, answerSheetIndex, 19, "F", AbstractSpreadsheetVerifier.SheetIndexType.Work) Then
            Return False
        End If

        Return True

    End Function
End Class
