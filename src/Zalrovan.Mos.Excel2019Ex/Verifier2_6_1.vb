Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパート問題 2.6.1 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_6_1
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

    ''' <summary>
    ''' シート名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetSheetName As String = "上半期集計"

    ''' <summary>
    ''' The list is shared by every instance and built once when the type is initialized, so callers
    ''' all receive this same list.
    ''' </summary>
    Private Shared _ConsolidateSheetList As New List(Of String)({"南青山店", "西新宿店", "自由が丘店"})
    Private Shared ReadOnly Property ConsolidateSheetList() As List(Of String)
        Get
            Return _ConsolidateSheetList
        End Get
    End Property

#End Region

    ''' <summary>
    ''' 検証を行います。
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim targetWorksheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetAnswerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Here -1 marks a missing sheet, so either book lacking the sheet fails.
        If targetWorksheetIndex = -1 OrElse targetAnswerSheetIndex = -1 Then
            Return False
        End If

        Dim targetWorksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet = WorkDocument.GetWorkSheet(targetWorksheetIndex)
        Dim targetAnswerWorksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet = AnswerDocument.GetWorkSheet(targetAnswerSheetIndex)

        Dim workDataConsolidate As DocumentFormat.OpenXml.Spreadsheet.DataConsolidate = targetWorksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.DataConsolidate).FirstOrDefault
        Dim answerDataConsolidate As DocumentFormat.OpenXml.Spreadsheet.DataConsolidate = targetAnswerWorksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.DataConsolidate).FirstOrDefault

        ' 連結の設定確認
        If (Not Me.IsSameDataConsolidate(workDataConsolidate, answerDataConsolidate, ConsolidateSheetList)) Then
            Return False
        End If

        ' セルの内容の確認
        Dim columns() As String = {"A", "I"} ' A列とI列で比較
        For Each columnName As String In columns
            Dim column As Integer = SpreadsheetDocument.GetColumnNumberFromLetter(columnName)
            ' Two columns by eight rows gives 16 cells, and each needs both its formula and its
            ' returned value to match.
            For idx As Integer = 3 To 10
                ' 数式のチェック
                If (Not Me.IsSameFormulaA1(targetWorksheetIndex, idx, column, Nothing, AbstractSpreadsheetVerifier.SheetIndexType.Index)) Then
                    Return False
                End If
                ' 数式の返す値のチェック
                If (Not Me.IsSameString(TargetSheetName, idx, column)) Then
                    Return False
                End If
            Next
        Next
        Return True

    End Function

End Class
