' Checks that the defined name exists in the work workbook, that it refers to an accepted range,
' and that cells A3:C10 have the same style and font as in the answer workbook. The name lookup
' runs first; the cell comparison runs only if the name exists and its reference is in
' ExpectedList.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' 「店舗コード」シートにおいてセル範囲A4:B9に「店舗コード」という名前が設定されたことを検証する
''' </summary>
Public Class Verifier1_2_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "店舗コード"
    ' 「店舗コード」
    Private Const DefinedName As String = "店舗コード"

    ''' <summary>
    ''' Membership is an exact string test on the defined name's InnerText, so the reference must
    ''' match character for character. For example, 店舗コード!A4:B9 without the $ signs is rejected.
    ''' </summary>
    Public Shared ExpectedList As New List(Of String)(New String() {
        "店舗コード!$A$4:$B$9"
    })

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' The defined name is found by an exact String.Equals on the Name value, which CStr turns
        ' into a plain String. If no name matches, the result is Nothing.
        Dim workDefinedName As DocumentFormat.OpenXml.Spreadsheet.DefinedName = WorkDocument.GetDefinedNames(workSheetIndex).FirstOrDefault(Function(dn) DefinedName.Equals(CStr(dn.Name)))
        If workDefinedName Is Nothing Then Return False
        If Not ExpectedList.Contains(workDefinedName.InnerText) Then Return False

        ' A~C列の3~10行目のセルの書式とフォントが一致していることを検証する
        Dim startColNum As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim endColNum As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("C")
        ' Each of the 24 cells (3 columns by 8 rows) must pass both IsSameCellStyleFull and
        ' IsSameFont against the same coordinates in the answer sheet. The first difference
        ' returns False.
        For col As Integer = startColNum To endColNum
            For row As Integer = 3 To 10
                Dim workCellStyle As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, row, col)
                Dim answerCellStyle As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, row, col)
                If Not IsSameCellStyleFull(workCellStyle, answerCellStyle) Then Return False

                Dim workFont As Font = WorkDocument.GetCellFont(workSheetIndex, row, col)
                Dim answerFont As Font = AnswerDocument.GetCellFont(answerSheetIndex, row, col)
                If Not IsSameFont(workFont, answerFont) Then Return False
            Next
        Next

        Return True
    End Function
End Class
