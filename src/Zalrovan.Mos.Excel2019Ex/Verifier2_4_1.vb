' Compares cell H99 on the target sheet with IsSameFormulaA1, given the answer's cell and a list
' of one expected formula. Only this single row is checked.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' ステップ 2.4[関数を挿入する]-1
''' </summary>
Public Class Verifier2_4_1
	Inherits AbstractSpreadsheetVerifier


	Private Const TargetSheetName As String = "個人成績"

	''' <summary>
	''' 判定式（Ａ１形式）
	''' </summary>
	Private Shared _expectedFormulaBaseList As List(Of String)
	''' <summary>
	''' Built once in a shared field on first access. The formula has no row placeholder because
	''' only row 99 is checked.
	''' </summary>
	Private Shadows ReadOnly Property ExpectedFormulaBaseList() As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				_expectedFormulaBaseList.Add("(G99-実技平均)/実技標準偏差*10+50")
			End If
			Return _expectedFormulaBaseList
		End Get
	End Property


	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

		If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

		' Converts the column letter to the column number that IsSameFormulaA1 takes.
		Dim colH = SpreadsheetDocument.GetColumnNumberFromLetter("H")
		'９９行目について固定の数式であればOKとする

		If Not IsSameFormulaA1(workSheetIndex, 99, colH, answerSheetIndex, ExpectedFormulaBaseList) Then
			Return False
		End If

		Return True
	End Function

End Class
