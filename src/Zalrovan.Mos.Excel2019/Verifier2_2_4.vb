' Checks the view settings of sheet 案内. VerifyInner requires the sheet at the same index in both
' workbooks. It then compares gridline visibility through IsSameShowGridLines and the work sheet's
' view values through IsSameSheetViewValues. IsSameShowGridLines compares how many views each
' sheet has and the ShowGridLines value of the first view.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_2_4
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "案内"

    ''' <summary>
    ''' シート”案内”の「枠線を表示する」の設定があればTrue
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' The index itself is compared, so the sheet fails if it sits at another position in the
        ' work workbook.
        If workSheetIndex <> answerSheetIndex Then
            Return False
        End If

        If Not IsSameShowGridLines(workSheetIndex, answerSheetIndex) Then
            Return False
        End If

        ''画面の比率（％）チェック
        If Not IsSameSheetViewValues(workSheetIndex, SheetIndexType.Work) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameShowGridLines(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        ''枠線の表示/非表示のチェック
        Dim workWorksheet = WorkDocument.GetWorkSheetPart(workSheetIndex).Worksheet
        Dim answerWorksheet = AnswerDocument.GetWorkSheetPart(answerSheetIndex).Worksheet

        Dim workSheetViews = workWorksheet.SheetViews
        Dim answerSheetViews = answerWorksheet.SheetViews

        ' Count enumerates the child elements of SheetViews, so an extra view on either side fails
        ' before any value is read.
        If workSheetViews.Count <> answerSheetViews.Count Then
            Return False
        End If

        Dim workSheetView = workSheetViews.Elements(Of SheetView)().FirstOrDefault
        Dim answerSheetView = answerSheetViews.Elements(Of SheetView)().FirstOrDefault

        ' Only the first SheetView of each sheet is compared; any further views are ignored.
        If Not IsSameVal_OpenXmlSimpleType(workSheetView.ShowGridLines, answerSheetView.ShowGridLines) Then
            Return False
        End If

        Return True
    End Function

End Class
