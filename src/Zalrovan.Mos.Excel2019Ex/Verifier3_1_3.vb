' Checks the loan payment formulas in column H of the リフォーム sheet of the work workbook. For each
' row, VerifyInner expands every PMT pattern with that row number and accepts the cell if it
' matches any resulting string, stopping at the first row that fails. VerifyInnerMistake compares
' the formulas in I8 and H9 instead, passing Nothing as the expected list.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_1_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "リフォーム"
    ''' <summary>
    ''' The {0} is replaced by the row number, so row 3 gives "PMT($E$3/12,G3*12,$E$2)". The eight
    ''' variants differ only in whether column G is absolute and in which optional trailing
    ''' arguments are written.
    ''' </summary>
    Private ExpectedPatternList As New List(Of String) From
        {
            "PMT($E$3/12,G{0}*12,$E$2)",
            "PMT($E$3/12,G{0}*12,$E$2,0,0)",
            "PMT($E$3/12,G{0}*12,$E$2,0)",
            "PMT($E$3/12,G{0}*12,$E$2,,0)",
            "PMT($E$3/12,$G{0}*12,$E$2)",
            "PMT($E$3/12,$G{0}*12,$E$2,0,0)",
            "PMT($E$3/12,$G{0}*12,$E$2,0)",
            "PMT($E$3/12,$G{0}*12,$E$2,,0)"
        }

    Protected Overrides Function VerifyInner() As Boolean


        'チェック対象のシートのインデックスを取得します.
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        'チェック対象のシートが見つかったらチェック開始
        If workSheetIndex >= 0 Then
            Dim columnX As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("H")

            ' Rows 3 through 8 inclusive, which are H3:H8. A single mismatching row makes the
            ' whole check False.
            For row As Integer = 3 To 8
                Dim expectedList As New List(Of String)
                For Each expected As String In ExpectedPatternList
                    expectedList.Add(String.Format(expected, row))
                Next

                ' The answer sheet index is passed on without its own negative check; only the
                ' work sheet index is guarded.
                If Not Me.IsSameFormulaA1(workSheetIndex, row, columnX, answerSheetIndex, expectedList) Then
                    Return False
                End If
            Next

            Return True

        End If

        '見つからなかった場合
        Return False


    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' I8 and H9 are checked with SheetIndexType.Answer as the last argument, rather than the
        ' answer index and pattern list that the row loop uses.
        If Not Me.IsSameFormulaA1(workSheetIndex, 8, SpreadsheetDocument.GetColumnNumberFromLetter("I"), Nothing, SheetIndexType.Answer) Then
            Return False
        End If

        If Not Me.IsSameFormulaA1(workSheetIndex, 9, SpreadsheetDocument.GetColumnNumberFromLetter("H"), Nothing, SheetIndexType.Answer) Then
            Return False
        End If

        Return True
    End Function
End Class
