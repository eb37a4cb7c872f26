' Passes only when the work document's "商品一覧" sheet exists and cell F2 has no hyperlink; the
' answer document is not consulted.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_5_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "商品一覧"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        'ハイパーリンクの設定されているセルがありません
        If workSheetIndex < 0 Then Return False
        ' Any hyperlink found on F2 fails the check, whatever its target.
        If (WorkDocument.GetCellHyperLink(workSheetIndex, 2, "F") IsNot Nothing) Then
            Return False
        End If
        Return True

    End Function

End Class
