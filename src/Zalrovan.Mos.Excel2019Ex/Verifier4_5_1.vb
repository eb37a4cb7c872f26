' Passes only when the learner's sheet has a sheetFormatPr element that carries neither
' outlineLevelCol nor outlineLevelRow, meaning no grouping outline is recorded.
Imports System.Linq

Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_5_1
    Inherits AbstractSpreadsheetVerifier

    Private Const SheetName As String = "来客数集計"

    Protected Overrides Function VerifyInner() As Boolean

        'ワークブック内のシートの位置の取得
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(Verifier4_5_1.SheetName)

        '--------------------------------------
        ' アウトラインの確認
        '--------------------------------------
        Dim workFormatProperties As DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties = Me.WorkDocument.GetWorkSheet(workIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties)().FirstOrDefault()
        ' A sheet with no sheetFormatPr element at all fails.
        If workFormatProperties Is Nothing Then
            Return False
        End If
        ' Only the presence of each attribute is tested, so any value fails, including 0.
        If Not workFormatProperties.OutlineLevelColumn Is Nothing Then
            Return False
        End If
        If Not workFormatProperties.OutlineLevelRow Is Nothing Then
            Return False
        End If

        Return True
    End Function

End Class
