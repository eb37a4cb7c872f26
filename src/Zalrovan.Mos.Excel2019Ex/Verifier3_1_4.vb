' Checks that A11 on the リフォーム sheet holds the same shared string as the answer workbook, both in
' text and in formatting. The cell's value is read as a position in each workbook's shared string
' table. The two string items are then compared by their whole inner text, and then by the outer
' XML of their last child element.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_1_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "リフォーム"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        Dim columnX As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim rowY As Integer = 11

        Dim workCell As Cell = Me.WorkDocument.GetCell(workSheetIndex, rowY, columnX)
        Dim answerCell As Cell = Me.AnswerDocument.GetCell(answerSheetIndex, rowY, columnX)

        Dim workValue As String = workCell.InnerText

        ' The cell must store a shared string index. Integer.Parse throws on a non-numeric value,
        ' and so on an empty one.
        Dim workStrId As Integer = Integer.Parse(workValue)
        Dim workSharedString As SharedStringItem
        Dim workWorkbookPart = Me.WorkDocument.Document.WorkbookPart
        ' ElementAt takes the item at that zero-based position, so index 5 is the sixth
        ' SharedStringItem in the table.
        workSharedString = workWorkbookPart.SharedStringTablePart.SharedStringTable.Elements(Of SharedStringItem)().ElementAt(workStrId)

        Dim answerValue As String = answerCell.InnerText
        Dim answerStrId As Integer = Integer.Parse(answerValue)
        Dim answerSharedString As SharedStringItem
        Dim answerWorkbookPart = Me.AnswerDocument.Document.WorkbookPart
        ' Once both items are resolved, any difference in the combined text fails. A difference in
        ' the last child's markup, such as the run properties of the final run, also fails.
        answerSharedString = answerWorkbookPart.SharedStringTablePart.SharedStringTable.Elements(Of SharedStringItem)().ElementAt(answerStrId)


        'テキストの比較
        If (Not answerSharedString.InnerText.Equals(workSharedString.InnerText)) Then Return False

        'テキストの修飾比較
        If (Not answerSharedString.LastChild.OuterXml.ToString().Equals(workSharedString.LastChild.OuterXml.ToString())) Then Return False

        ' Reached only when both the text and the last child's XML are equal.
        Return True
    End Function

End Class
