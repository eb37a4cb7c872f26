Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Passes when cell I3 on the sheet is accepted by IsSameFormulaA1 against four COUNTIFS formulas.
''' </summary>
Public Class Verifier2_1_1
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "問い合わせ記録"
	''' <summary>
	''' Shared, so the list is built on the first read of ExpectedFormulaBaseList and then reused by
	''' every instance.
	''' </summary>
	Private Shared _expectedFormulaBaseList As List(Of String)

	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				' Both orders of the two criteria pairs are accepted, each with and without
				' array braces.
				_expectedFormulaBaseList.Add("COUNTIFS(C4:C100,""操作方法"",E4:E100,""○"")")
				_expectedFormulaBaseList.Add("COUNTIFS(E4:E100,""○"",C4:C100,""操作方法"")")
				_expectedFormulaBaseList.Add("{COUNTIFS(C4:C100,""操作方法"",E4:E100,""○"")}")
				_expectedFormulaBaseList.Add("{COUNTIFS(E4:E100,""○"",C4:C100,""操作方法"")}")

			End If
			Return _expectedFormulaBaseList
		End Get
	End Property

	''' <summary>
	''' The formula list is passed unformatted, because the ranges C4:C100 and E4:E100 are fixed and
	''' contain no row placeholder.
	''' </summary>
	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' GetSheetIndex gives -1 for a missing sheet, and the sheet must exist in both workbooks.
		If workSheetIndex = -1 OrElse answerIndex = -1 Then
			Return False
		End If

		' Only cell I3 is checked.
		If Not IsSameFormulaA1(workSheetIndex, 3,
			   Mos2019.Core.SpreadsheetDocument.GetColumnNumberFromLetter("I"), answerIndex, ExpectedFormulaBaseList) Then
			Return False
		End If


		Return True
	End Function

End Class
