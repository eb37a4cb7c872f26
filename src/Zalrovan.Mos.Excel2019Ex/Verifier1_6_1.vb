' Checks that every cell in column F, rows 3 to 87 of the July record sheet, holds one of the
' accepted HLOOKUP formulas, comparing against the answer workbook.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_6_1
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "営業記録（7月）"
	''' <summary>
	''' Shared, so the list is built on first use and then reused by every instance.
	''' </summary>
	Private Shared _expectedFormulaBaseList As List(Of String)

	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				' Both FALSE and 0 are accepted as the exact-match argument, each with and without
				' surrounding braces.
				_expectedFormulaBaseList.Add("HLOOKUP(テーブル2[[#ThisRow],[入場区分]],料金表!$A$4:$D$5,2,FALSE)")
				_expectedFormulaBaseList.Add("HLOOKUP(テーブル2[[#ThisRow],[入場区分]],料金表!$A$4:$D$5,2,0)")
				_expectedFormulaBaseList.Add("{HLOOKUP(テーブル2[[#ThisRow],[入場区分]],料金表!$A$4:$D$5,2,FALSE)}")
				_expectedFormulaBaseList.Add("{HLOOKUP(テーブル2[[#ThisRow],[入場区分]],料金表!$A$4:$D$5,2,0)}")

			End If
			Return _expectedFormulaBaseList
		End Get
	End Property

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex = -1 OrElse answerIndex = -1 Then
			Return False
		End If

		' Rows 3 to 87 inclusive; one mismatched cell fails the whole task.
		For rowIndex As Integer = 3 To 87
			If Not IsSameFormulaA1(workSheetIndex, rowIndex,
				   Mos2019.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerIndex, ExpectedFormulaBaseList) Then
				Return False
			End If
		Next

		Return True
	End Function

End Class
