' Checks two formulas in column M of the 契約一覧 sheet, rows 4 and 5, against the model answer
' workbook. A lazily built, shared list of MAXIFS formula templates holds every accepted spelling.
' In each template, the row number is a placeholder for the gender criterion cell in column L.
' VerifyInner looks up the sheet in both workbooks, fills the templates in for each row and hands
' the resulting list to IsSameFormulaA1. It stops at the first row that does not match.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_1_2
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const TargetSheetName As String = "契約一覧"
    ''' <summary>
    ''' Holds 48 templates. The first 24 cover the three criteria (lower age bound, upper age bound,
    ''' gender) in all six orders. Each order appears with the lower bound written "&gt;=20" or
    ''' "&gt;19" and the upper bound written "&lt;=29" or "&lt;30", which select the same
    ''' whole-number ages. The second 24 repeat the first inside braces, the way an array formula is
    ''' written. The _xlfn. prefix is how MAXIFS appears in stored formula text.
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            ' Built on first access only; because the backing field is Shared, every instance
            ' after that reuses the same list.
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,"">=20"",年齢,""<=29"",性別,L{0})")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,"">=20"",年齢,""<30"",性別,L{0})")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,"">19"",年齢,""<=29"",性別,L{0})")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,"">19"",年齢,""<30"",性別,L{0})")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,""<=29"",年齢,"">=20"",性別,L{0})")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,""<30"",年齢,"">=20"",性別,L{0})")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,""<=29"",年齢,"">19"",性別,L{0})")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,""<30"",年齢,"">19"",性別,L{0})")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,""<=29"",性別,L{0},年齢,"">=20"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,""<30"",性別,L{0},年齢,"">=20"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,""<=29"",性別,L{0},年齢,"">19"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,""<30"",性別,L{0},年齢,"">19"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,"">=20"",性別,L{0},年齢,""<=29"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,"">=20"",性別,L{0},年齢,""<30"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,"">19"",性別,L{0},年齢,""<=29"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,年齢,"">19"",性別,L{0},年齢,""<30"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,性別,L{0},年齢,"">=20"",年齢,""<=29"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,性別,L{0},年齢,"">=20"",年齢,""<30"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,性別,L{0},年齢,"">19"",年齢,""<=29"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,性別,L{0},年齢,"">19"",年齢,""<30"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,性別,L{0},年齢,""<=29"",年齢,"">=20"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,性別,L{0},年齢,""<30"",年齢,"">=20"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,性別,L{0},年齢,""<=29"",年齢,"">19"")")
                _expectedFormulaBaseList.Add("_xlfn.MAXIFS(積立月額,性別,L{0},年齢,""<30"",年齢,"">19"")")
                ' Doubled braces are String.Format escapes, so for row 4 this template becomes
                ' {_xlfn.MAXIFS(積立月額,年齢,">=20",年齢,"<=29",性別,L4)} with single literal braces around
                ' the formula.
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,"">=20"",年齢,""<=29"",性別,L{0})}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,"">=20"",年齢,""<30"",性別,L{0})}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,"">19"",年齢,""<=29"",性別,L{0})}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,"">19"",年齢,""<30"",性別,L{0})}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,""<=29"",年齢,"">=20"",性別,L{0})}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,""<30"",年齢,"">=20"",性別,L{0})}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,""<=29"",年齢,"">19"",性別,L{0})}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,""<30"",年齢,"">19"",性別,L{0})}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,""<=29"",性別,L{0},年齢,"">=20"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,""<30"",性別,L{0},年齢,"">=20"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,""<=29"",性別,L{0},年齢,"">19"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,""<30"",性別,L{0},年齢,"">19"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,"">=20"",性別,L{0},年齢,""<=29"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,"">=20"",性別,L{0},年齢,""<30"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,"">19"",性別,L{0},年齢,""<=29"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,年齢,"">19"",性別,L{0},年齢,""<30"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,性別,L{0},年齢,"">=20"",年齢,""<=29"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,性別,L{0},年齢,"">=20"",年齢,""<30"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,性別,L{0},年齢,"">19"",年齢,""<=29"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,性別,L{0},年齢,"">19"",年齢,""<30"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,性別,L{0},年齢,""<=29"",年齢,"">=20"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,性別,L{0},年齢,""<30"",年齢,"">=20"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,性別,L{0},年齢,""<=29"",年齢,"">19"")}}")
                _expectedFormulaBaseList.Add("{{_xlfn.MAXIFS(積立月額,性別,L{0},年齢,""<30"",年齢,"">19"")}}")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property
    ''' <summary>
    ''' Shared backing store for ExpectedFormulaBaseList; it stays Nothing until the property is
    ''' first read.
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)
    Protected Overrides Function VerifyInner() As Boolean
        ''対象シートの判定
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' A missing sheet in either workbook fails the check outright, before any formula is
        ' compared.
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

        ''数式を確認する
        For currentRow As Integer = 4 To 5
            '作業者、模範解答の のいずれかが含む何かの数式である
            Dim expectedFormulaList As New List(Of String)()
            '期待値のリストに値を追加する
            For Each expectedFormulaBase As String In ExpectedFormulaBaseList
                ' A fresh list is built per row so the placeholder is filled with that row only;
                ' row 5 turns L{0} into L5, and the shared templates themselves are never changed.
                expectedFormulaList.Add(String.Format(expectedFormulaBase, currentRow))
            Next
            '数式を確認する
            Dim isSame As Boolean = IsSameFormulaA1(workSheetIndex, currentRow, "M", answerSheetIndex, expectedFormulaList)
            ' The first row that fails ends the check with False, so row 5 is compared only when
            ' row 4 passes.
            If isSame = False Then Return False
        Next

        ' Reached only when rows 4 and 5 both matched.
        Return True
    End Function

End Class
