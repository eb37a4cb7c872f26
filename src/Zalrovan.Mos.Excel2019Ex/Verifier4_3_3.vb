Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Drawing

''' <summary>
''' Checks a linked picture: it must show the same cell range as the answer and have its top-left
''' corner in the same cell.
''' </summary>
Public Class Verifier4_3_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 対象シート名
    ''' </summary>
    Private Const TargetSheetName As String = "申込人数集計"

    ''' <summary>
    ''' 検証実行⇒True
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        Dim workWorkSheetPart As WorksheetPart = Me.WorkDocument.GetWorkSheetPart(workIndex)
        Dim answWorkSheetPart As WorksheetPart = Me.AnswerDocument.GetWorkSheetPart(answIndex)
        ' A missing sheet, or a sheet with no drawing part, has no picture, so the task is not done.
        If workWorkSheetPart Is Nothing OrElse workWorkSheetPart.DrawingsPart Is Nothing Then
            Return False
        End If
        If workWorkSheetPart.DrawingsPart.WorksheetDrawing Is Nothing Then
            Return False
        End If

        ' Takes the node three levels below the drawing root. On the learner's side TryCast gives
        ' Nothing when that node is not a TwoCellAnchor (e.g. an ordinary picture), and the check
        ' below fails the task.
        Dim workTwoCellAnchor As TwoCellAnchor = TryCast(workWorkSheetPart.DrawingsPart.WorksheetDrawing.FirstChild.FirstChild.FirstChild, TwoCellAnchor)
        Dim answTwoCellAnchor As TwoCellAnchor = DirectCast(answWorkSheetPart.DrawingsPart.WorksheetDrawing.FirstChild.FirstChild.FirstChild, TwoCellAnchor)
        If workTwoCellAnchor Is Nothing Then
            Return False
        End If

        If Not Me.IsSameNonVisualPicturePropertiesExtension(workTwoCellAnchor, answTwoCellAnchor) Then
            Return False
        End If
        ' The marker row and column are compared as text. Only the starting cell must match;
        ' offsets and the end marker are ignored.
        If Not answTwoCellAnchor.FromMarker.RowId.Text.Equals(workTwoCellAnchor.FromMarker.RowId.Text) Then
            Return False
        End If
        If Not answTwoCellAnchor.FromMarker.ColumnId.Text.Equals(workTwoCellAnchor.FromMarker.ColumnId.Text) Then
            Return False
        End If

        Return True
    End Function


    Private Function IsSameNonVisualPicturePropertiesExtension(workTwoCellAnchor As TwoCellAnchor, answerTwoCellAnchor As TwoCellAnchor) As Boolean

        ' get picture.
        Dim workPicture As DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture = workTwoCellAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture).FirstOrDefault
        Dim answerPicture As DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture = answerTwoCellAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture).FirstOrDefault

        If (workPicture Is Nothing) Then
            Return False
        End If
        If (workPicture.NonVisualPictureProperties Is Nothing) Then
            Return False
        End If
        ' CameraTool is the Office 2010 extension that holds the source range of a linked picture.
        ' An ordinary picture has none. The two ranges must have the same text.
        If workPicture.NonVisualPictureProperties.Descendants(Of DocumentFormat.OpenXml.Office2010.Drawing.CameraTool).FirstOrDefault Is Nothing Then
            Return False
        End If
        If Not workPicture.NonVisualPictureProperties.NonVisualPictureDrawingProperties.NonVisualPicturePropertiesExtensionList.GetFirstChild(Of NonVisualPicturePropertiesExtension).GetFirstChild(Of DocumentFormat.OpenXml.Office2010.Drawing.CameraTool).CellRange.ToString().Equals(answerPicture.NonVisualPictureProperties.NonVisualPictureDrawingProperties.NonVisualPicturePropertiesExtensionList.GetFirstChild(Of NonVisualPicturePropertiesExtension).GetFirstChild(Of DocumentFormat.OpenXml.Office2010.Drawing.CameraTool).CellRange.ToString()) Then
            Return False
        End If

        Return True
    End Function
End Class
