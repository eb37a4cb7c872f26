' Checks that a sheet of the work workbook has the same pane setup as the sheet of the same name
' in the answer workbook. VerifyInner looks up the sheet index in both workbooks and passes both
' to IsSameSheetViewPane. That method compares the first SheetView of each sheet: its pane state
' and vertical split, and, when the work pane names a top-left cell, whether that cell is A4.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_2_2
    Inherits AbstractSpreadsheetVerifier
    Const targetSheetName As String = "クーポンコード発行用"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(targetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(targetSheetName)

        ' This rejects only a missing work sheet; a missing answer sheet gives -1 and is rejected
        ' by the first check in IsSameSheetViewPane.
        If workSheetIndex < 0 Then Return False
        If Not IsSameSheetViewPane(workSheetIndex, answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameSheetViewPane(sheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False
        Dim workSheet As Worksheet = WorkDocument.GetWorkSheetPart(sheetIndex).Worksheet
        Dim answerSheet As Worksheet = AnswerDocument.GetWorkSheetPart(answerSheetIndex).Worksheet

        ' シートビュー
        Dim workSheetViews = workSheet.SheetViews
        Dim answerSheetViews = answerSheet.SheetViews
        ' If the two sheets have a different number of view elements, the check fails before any
        ' view is compared.
        If workSheetViews.Count <> answerSheetViews.Count Then Return False

        Dim workSheetView As SheetView = workSheetViews.Elements(Of SheetView)().FirstOrDefault()
        Dim answerSheetView As SheetView = answerSheetViews.Elements(Of SheetView)().FirstOrDefault()
        ' When neither sheet has a SheetView, the panes count as the same.
        If workSheetView Is Nothing AndAlso answerSheetView Is Nothing Then Return True

        If IsExistEither(workSheetView, answerSheetView) Then Return False

        ' When neither view has a Pane, the sheets match; the Pane fields are read only after
        ' IsExistEither has been checked for both.
        If workSheetView.Pane Is Nothing AndAlso answerSheetView.Pane Is Nothing Then Return True
        If IsExistEither(workSheetView.Pane, answerSheetView.Pane) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workSheetView.Pane.State, answerSheetView.Pane.State, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workSheetView.Pane.VerticalSplit, answerSheetView.Pane.VerticalSplit, Nothing) Then Return False
        ' Only the work pane's TopLeftCell is checked, and it is compared with the fixed text A4
        ' rather than with the answer; if it is absent, this check passes.
        If workSheetView.Pane.TopLeftCell IsNot Nothing Then If workSheetView.Pane.TopLeftCell.Value.Equals("A4") = False Then Return False

        Return True
    End Function
End Class
