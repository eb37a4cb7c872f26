' Checks column J rows 4 to 104 of the target sheet against formulas built for each row, then J105
' and K104 against the answer alone. For those two cells Nothing is passed as the expected list.
' Every expected template carries a {0} placeholder for the row number, filled in before the cell
' is checked.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' ステップ 2.4[関数を挿入する]-2
''' </summary>
Public Class Verifier2_4_2
	Inherits AbstractSpreadsheetVerifier


	Private Const TargetSheetName As String = "個人成績"

	''' <summary>
	''' Kept per instance, not shared. In the last two templates the doubled braces become single
	''' literal braces after String.Format. For row 7, the first template gives
	''' _xlfn.IFS(I7&gt;=160,"A",I7&gt;=100,"B",TRUE,"C") and the third gives the same text wrapped
	''' in { }.
	''' </summary>
	Private _expectedFormulaBaseList As List(Of String)
	Private ReadOnly Property ExpectedFormulaBaseList() As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				_expectedFormulaBaseList.Add("_xlfn.IFS(I{0}>=160,""A"",I{0}>=100,""B"",TRUE,""C"")")
				_expectedFormulaBaseList.Add("_xlfn.IFS(I{0}>=160,""A"",I{0}>=100,""B"",I{0}<100,""C"")")
				_expectedFormulaBaseList.Add("{{_xlfn.IFS(I{0}>=160,""A"",I{0}>=100,""B"",TRUE,""C"")}}")
				_expectedFormulaBaseList.Add("{{_xlfn.IFS(I{0}>=160,""A"",I{0}>=100,""B"",I{0}<100,""C"")}}")
			End If
			Return _expectedFormulaBaseList
		End Get
	End Property

	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

		If workSheetIndex < 0 Then Return False

		Dim colJ = SpreadsheetDocument.GetColumnNumberFromLetter("J")
		'４～１０４行目について固定の数式であればOKとする
		For i As Integer = 4 To 104
			'想定される数式を登録
			Dim expectedFormulaList As New List(Of String)
			' A new list is built for every row so that each {0} is replaced with that row's
			' number.
			For Each f In ExpectedFormulaBaseList
				expectedFormulaList.Add(String.Format(f, i))
			Next

			If Not IsSameFormulaA1(workSheetIndex, i, colJ, answerSheetIndex, expectedFormulaList) Then Return False
		Next

		'１０５行目の数式を判定
		If Not IsSameFormulaA1(workSheetIndex, 105, colJ, answerSheetIndex, Nothing) Then Return False


		Dim colK = SpreadsheetDocument.GetColumnNumberFromLetter("K")
		' K104 is compared with Nothing as the expected list, the same way as J105.
		If Not IsSameFormulaA1(workSheetIndex, 104, colK, answerSheetIndex, Nothing) Then Return False

		Return True
	End Function

End Class
