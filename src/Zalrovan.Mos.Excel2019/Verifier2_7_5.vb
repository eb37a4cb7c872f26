' Checks only the work document; the answer document is never read. The FilterPrivacy workbook
' property must be present and true, and no sheet may hold any comment. Sheets are visited by
' position from 0 to the sheet count minus 1.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
Public Class Verifier2_7_5
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
#End Region

    Protected Overrides Function VerifyInner() As Boolean

        '問２で作成されたフォルダ以下の Excel ファイルすべてで「コメントの自動調整」の設定が有効化されていることを確認する
        If WorkDocument.GetWorkbookProperties().FilterPrivacy Is Nothing Then
            ' A missing attribute counts as not set. This test runs first so that the Value read
            ' below never runs on Nothing.
            Return False
        End If
        If WorkDocument.GetWorkbookProperties().FilterPrivacy.Value = False Then
            Return False
        End If

        'コメントが存在しないことを確認する
        For sheetIndex As Integer = 0 To WorkDocument.GetSheets().Count - 1
            Dim comments As Comment() = WorkDocument.GetAllComments(sheetIndex)
            ' A sheet with one or more comments fails the check. If the workbook has no sheets,
            ' the loop is skipped and the check passes.
            If comments.Count <> 0 Then Return False
        Next

        Return True
    End Function


End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
