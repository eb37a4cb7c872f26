' Checks the VLOOKUP formulas in column E of the room list for rows 4 through 24. Each formula is
' normalized and accepted outright when it equals one of four approximate-match forms. Otherwise
' it still passes if it starts the same lookup with a fourth argument, its cached value matches
' the answer, and it contains neither FALSE) nor 0). The mistake check compares two fixed
' formulas, plus the thick top and bottom flags of rows 4 to 24, with the answer.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 3.1-1 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_1_1
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

    ''' <summary>
    ''' シート名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetSheetName As String = "部屋一覧"

#End Region

    ''' <summary>
    ''' 検証を行います。
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetWorksheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetAnswerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If targetWorksheetIndex < 0 Then
            Return False
        End If

        Dim column As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("E")

        ' FALSE or 0 as VLOOKUP's last argument selects exact match, and the text test finds these
        ' endings anywhere in the formula.
        Dim exclusionFormulaA1List As New List(Of String)({"FALSE)", "0)"})
        For row As Integer = 4 To 24

            ' セルの数式の取得
            Dim formulaA1 As String = _
                Me.WorkOfficeDocument.Worksheet(targetWorksheetIndex + 1).Cell(row, column).FormulaA1.Replace(Space(1), String.Empty).ToUpper()

            ' とりうる数式の候補
            Dim formulaTemp1 As String = String.Format("VLOOKUP(C{0},$G$9:$H$12,2)", row)
            ' Spaces were stripped and the formula upper-cased, so typing vlookup(c4, $g$9:$h$12,
            ' 2, true) matches this candidate for row 4.
            Dim formulaTemp2 As String = String.Format("VLOOKUP(C{0},$G$9:$H$12,2,TRUE)", row)
            Dim formulaTemp3 As String = String.Format("VLOOKUP(C{0},部屋一覧!$G$9:$H$12,2)", row)
            Dim formulaTemp4 As String = String.Format("VLOOKUP(C{0},部屋一覧!$G$9:$H$12,2,TRUE)", row)

            ' とりうる数式の候補が含まれている場合は通す
            Dim acceptedFormulaList As New List(Of String)({formulaTemp1, formulaTemp2, formulaTemp3, formulaTemp4})

            '2013で入力オートフォーマット[引数は 1: =VLOOKUP(C4,$G$9:$H$12,2,FALSE)、2: =VLOOKUP(C4,$G$9:$H$12,2,0)が入ってしまう問題]
            If acceptedFormulaList.Contains(formulaA1) = False Then

                ' Each prefix ends at the comma before a fourth argument, so any fourth argument
                ' passes this test; e.g. VLOOKUP(C4,$G$9:$H$12,2,1) for row 4.
                Dim formulaTemp5 As String = String.Format("VLOOKUP(C{0},$G$9:$H$12,2,", row)
                Dim formulaTemp6 As String = String.Format("VLOOKUP(C{0},部屋一覧!$G$9:$H$12,2,", row)

                '後でちゃんと静的な値に評価される場合に処理を通す
                Dim IsHaveInACorrectWay As Boolean = formulaA1.Contains(formulaTemp5) OrElse formulaA1.Contains(formulaTemp6)

                If IsHaveInACorrectWay = False Then
                    '数式を静的な値に変換する』をして完成状態を作成しようと思うとこのエラーに陥る
                    Return False
                End If

                ' 求める値が入っているかチェック
                If Me.IsSameValueCached(targetWorksheetIndex, targetAnswerSheetIndex, row, column, AbstractSpreadsheetVerifier.SheetIndexType.Index) = False Then
                    Return False
                End If


                '除外リストに含まれているものだったら中断
                For Each item In exclusionFormulaA1List
                    ' For example, VLOOKUP(C4,$G$9:$H$12,2,FALSE) contains FALSE) and fails even
                    ' when its cached value matches.
                    If formulaA1.Contains(item) Then
                        Return False
                    End If
                Next

            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' ミスパターンを検証する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim targetSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If (targetSheetIndex < 0) Then
            Return False
        End If

        'FALSEの修正
        If Me.IsSameFormulaA1(targetSheetIndex, 25, SpreadsheetDocument.GetColumnNumberFromLetter("E"), Nothing, AbstractSpreadsheetVerifier.SheetIndexType.Index) = False Then
            Return False
        End If
        'TRUEの修正
        If Me.IsSameFormulaA1(targetSheetIndex, 24, SpreadsheetDocument.GetColumnNumberFromLetter("F"), Nothing, AbstractSpreadsheetVerifier.SheetIndexType.Index) = False Then
            Return False
        End If
        '罫線を目では見えないので、OoXMLレベルで比較
        For row As Integer = 4 To 24
            ' Rows are fetched by row number in each book, and ThickTop and ThickBot are the
            ' row-level flags for thick cell borders, so a border change shows up here.
            Dim workRow As DocumentFormat.OpenXml.Spreadsheet.Row = WorkDocument.GetRow(targetSheetIndex, row)
            Dim answerRow As DocumentFormat.OpenXml.Spreadsheet.Row = AnswerDocument.GetRow(answerSheetIndex, row)
            If Me.IsSameVal_OpenXmlSimpleType(workRow.ThickTop, answerRow.ThickTop, Nothing) = False Then
                Return False
            End If
            If Me.IsSameVal_OpenXmlSimpleType(workRow.ThickBot, answerRow.ThickBot, Nothing) = False Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
