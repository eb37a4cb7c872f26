' Checks the conditional formatting on range C3:Q3 of the 予定表 sheet. A block for that range found
' in only one of the two workbooks fails, and so do differing applied ranges.
' IsSameConditionalFormatting is then given four WEEKDAY formulas as its expected list.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_2_2
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const TargetSheetName As String = "予定表"
    Const TargetAddress As String = "C3:Q3"

    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' WEEKDAY's default return type is 1, so each pair is the same test written two
                ' ways: =7 picks Saturday and =1 picks Sunday. C3 is the top-left cell of the
                ' target range, which the formula is relative to.
                _expectedFormulaBaseList.Add("WEEKDAY(C3)=7")
                _expectedFormulaBaseList.Add("WEEKDAY(C3,1)=7")
                _expectedFormulaBaseList.Add("WEEKDAY(C3)=1")
                _expectedFormulaBaseList.Add("WEEKDAY(C3,1)=1")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property
    Protected Overrides Function VerifyInner() As Boolean
        ''対象シートの判定
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Only the worker's index is tested; the answer workbook is taken to contain the sheet.
        If workSheetIndex < 0 Then Return False

        '範囲を指定して、条件付き書式を取得する
        Dim workConditionalFormatting As ConditionalFormatting = WorkDocument.GetConditionalFormatting(workSheetIndex, TargetAddress)
        Dim answerConditionalFormatting As ConditionalFormatting = AnswerDocument.GetConditionalFormatting(answerSheetIndex, TargetAddress)
        ' どちらかにあり、どちらかにないならFail
        If IsExistEither(workConditionalFormatting, answerConditionalFormatting) = True Then Return False
        ' 条件付き書式が適用されている範囲、数式、条件付き書式の設定、すべて同じならOK
        Dim isSameVal As Boolean = IsSameVal_OpenXmlSimpleType(workConditionalFormatting.SequenceOfReferences, answerConditionalFormatting.SequenceOfReferences, Nothing)
        If isSameVal = False Then Return False

        Dim isSame As Boolean = IsSameConditionalFormatting(workSheetIndex, TargetAddress, answerSheetIndex, ExpectedFormulaBaseList)
        If isSame = False Then Return False

        Return True
    End Function

End Class
