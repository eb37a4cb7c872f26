' Checks that column G, rows 3 to 11 of the June summary sheet, holds the accepted AVERAGEIF
' formula, comparing each cell against the answer workbook.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_6_3
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "6月分集計"
	''' <summary>
	''' This field is per instance, unlike the Shared list in the other formula checks.
	''' </summary>
	Private _expectedFormulaBaseList As List(Of String)
	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				_expectedFormulaBaseList.Add("AVERAGEIF(テーブル1[曜日],[@曜日],テーブル1[入場者数])")
			End If
			Return _expectedFormulaBaseList
		End Get
	End Property

	Protected Overrides Function VerifyInner() As Boolean
		Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If targetSheetIndex < 0 Then
			Return False
		End If
		Dim columnNumber As Integer = Mos2019.Core.SpreadsheetDocument.GetColumnNumberFromLetter("G")
		For i = 3 To 11
			Dim expectedFormulaA1List As New List(Of String)
			For Each expectedFormula As String In ExpectedFormulaBaseList
				' String.Format would put the row number into a {0} placeholder; this base has
				' none, so only the spaces are removed.
				expectedFormulaA1List.Add(String.Format(expectedFormula, i).Replace(Space(1), String.Empty))
			Next
			If Not IsSameFormulaA1(targetSheetIndex, i, columnNumber, answerSheetIndex, expectedFormulaA1List) Then
				Return False
			End If
		Next
		Return True

	End Function

End Class
