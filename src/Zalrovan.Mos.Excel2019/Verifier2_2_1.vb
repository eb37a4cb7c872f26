' Compares formatting of sheet 案内 between the work and answer workbooks. VerifyInner requires
' cells B5 to B12 to match in cell style and alignment. VerifyInnerMistake checks A6 and C6 the
' same way. It then compares the sheet's column definitions pair by pair: the counts must match,
' and each pair must share Min, Max and Style.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_2_1
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "案内"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Rows 5 to 12 inclusive, eight cells in all; the first mismatch ends the check.
        For rowIndex As Integer = 5 To 12
            ''B列[価格]のセル書式
            If Not IsSameCellStyle(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then
                Return False
            End If
            ''B列[価格]の配置
            If Not IsSameCellAlignment(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then
                Return False
            End If
        Next
        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ''A列 郵便番号
        If Not IsSameCellStyle(workSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex) Then
            Return False
        End If

        If Not IsSameCellAlignment(workSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex) Then
            Return False
        End If

        ''C列 魅力
        If Not IsSameCellStyle(workSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then
            Return False
        End If

        If Not IsSameCellAlignment(workSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then
            Return False
        End If

        '列幅の設定Column>Style
        Dim workcolumns = WorkDocument.GetWorkSheet(workSheetIndex).Descendants(Of Columns)().FirstOrDefault()
        ' Only the first Columns element of each sheet is used.
        Dim answercolumns = AnswerDocument.GetWorkSheet(answerSheetIndex).Descendants(Of Columns)().FirstOrDefault()
        ' A work sheet with no column definitions fails at once.
        If workcolumns Is Nothing Then
            Return False
        End If
        Dim workcolumnList = workcolumns.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Column)()
        Dim answercolumnList = answercolumns.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Column)()

        ' Columns are paired by position, not by range. Work [1–1, 2–3] against answer [1–2, 3–3]
        ' passes the count but fails on the first Max, 1 against 2.
        If workcolumnList.Count <> answercolumnList.Count Then
            Return False
        End If
        For i As Integer = 0 To workcolumnList.Count - 1
            Dim workcol = workcolumnList(i)
            Dim answercol = answercolumnList(i)

            If Not IsSameVal_OpenXmlSimpleType(workcol.Min, answercol.Min) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlSimpleType(workcol.Max, answercol.Max) Then
                Return False
            End If

            ''Styleのチェック
            If workcol.Style Is Nothing AndAlso answercol.Style Is Nothing Then
                ''ロジック外のチェック項目へ
            Else
                ''片方あれば、比較
                If IsExistEither(workcol.Style, answercol.Style) Then
                    Return False
                End If

                ' Style indexes are compared only when at least one side has a Style and
                ' IsExistEither did not end the check.
                If Not IsSameVal_OpenXmlSimpleType(workcol.Style, answercol.Style) Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function
End Class
