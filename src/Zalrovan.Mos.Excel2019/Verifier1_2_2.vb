' Checks that the target sheet in the submitted workbook has the same pane settings as the answer
' workbook, such as a frozen or split window. VerifyInner finds the sheet in both workbooks and
' passes both indexes to IsSameSheetViewPane. That method follows the sheet views to the first
' view's pane, then compares the pane's state and its split offsets.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_2_2
    Inherits AbstractSpreadsheetVerifier
    Private Const targetSheetName = "クーポンコード発行用"

    Protected Overrides Function VerifyInner() As Boolean

        '対象シートのindexを取得
        Dim sheetIndex = WorkDocument.GetSheetIndex(targetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(targetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        ' Only the work index is checked above, so a missing answer sheet is rejected inside
        ' IsSameSheetViewPane by its -1 test.
        If Not IsSameSheetViewPane(sheetIndex, answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameSheetViewPane(sheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If
        Dim workSheet = WorkDocument.GetWorkSheetPart(sheetIndex).Worksheet
        Dim answerWorkSheet = AnswerDocument.GetWorkSheetPart(answerSheetIndex).Worksheet

        Dim sheetViews = workSheet.SheetViews
        Dim answerSheetViews = answerWorkSheet.SheetViews
        ' Different numbers of sheet views fail at once; when the counts are equal, only the first
        ' view on each side is compared.
        If sheetViews.Count <> answerSheetViews.Count Then
            Return False
        End If

        Dim sheetView = sheetViews.Elements(Of SheetView).FirstOrDefault
        Dim answerSheetView = answerSheetViews.Elements(Of SheetView).FirstOrDefault
        ' Two sheets with no view count as matching, because neither has a pane that could differ.
        If sheetView Is Nothing AndAlso answerSheetView Is Nothing Then
            Return True
        ElseIf IsExistEither(Of SheetView)(sheetView, answerSheetView) Then
            Return False
        End If

        ' When neither view has a pane, neither sheet is frozen or split, so they match; a pane on
        ' one side only fails.
        If sheetView.Pane Is Nothing AndAlso answerSheetView.Pane Is Nothing Then
            Return True
        ElseIf IsExistEither(Of Pane)(sheetView.Pane, answerSheetView.Pane) Then
            Return False
        End If

        ' Pane state, vertical split and horizontal split must all match, so freezing at a
        ' different cell fails here.
        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of PaneStateValues))(sheetView.Pane.State, answerSheetView.Pane.State, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(Of DoubleValue)(sheetView.Pane.VerticalSplit, answerSheetView.Pane.VerticalSplit, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(Of DoubleValue)(sheetView.Pane.HorizontalSplit, answerSheetView.Pane.HorizontalSplit, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class
