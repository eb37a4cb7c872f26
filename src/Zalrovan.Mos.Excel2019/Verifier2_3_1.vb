' Checks that column D of sheet 研修受講者, rows 4 to 23, holds a formula that joins the last and first
' name with a space. The accepted spellings sit in a shared, lazily built list covering CONCAT,
' CONCATENATE and TEXTJOIN. They use either [@…] or table-qualified [#ThisRow] references. For
' each row a fresh copy goes to IsSameFormulaA1 together with the answer sheet index.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_3_1
    Inherits AbstractSpreadsheetVerifier
    Const TargetSheetName As String = "研修受講者"

    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                ' Entries are exact texts, including one with a space after CONCATENATE. The
                ' _xlfn. prefix is how newer functions such as TEXTJOIN are stored in the file.
                ' The ",," forms leave TEXTJOIN's ignore-empty argument blank.
                _expectedFormulaBaseList = New List(Of String) From {
                                    "CONCAT([@LastName],"" "",[@FirstName])",
                                    "CONCATENATE ([@LastName],"" "",[@FirstName])",
                                    "CONCATENATE(テーブル1[[#ThisRow],[LastName]],"" "",テーブル1[[#ThisRow],[FirstName]])",
                                    "TEXTJOIN("" "",TRUE,[@LastName],[@FirstName])",
                                    "TEXTJOIN("" "",,[@LastName],[@FirstName])",
                                    "_xlfn.TEXTJOIN("" "",TRUE,テーブル1[[#ThisRow],[LastName]],テーブル1[[#ThisRow],[FirstName]])",
                                    "_xlfn.TEXTJOIN("" "",,テーブル1[[#ThisRow],[LastName]],テーブル1[[#ThisRow],[FirstName]])"
                                    }
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    ''' <summary>
    ''' 研修受講者シートのD列が他のテーブルの列との組み合わせ数式になっていればOK
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        ''シート存在チェック
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If
        ' Twenty rows, 4 to 23 inclusive; the first row that fails ends the check.
        For rowIndex As Integer = 4 To 23
            ''比較対象の数式をリストに追加する
            Dim ExpectedFormulaList As New List(Of String)

            For Each ExpectedFormulaBase In ExpectedFormulaBaseList
                ' The texts hold no braces, so formatting with no arguments copies each one
                ' unchanged.
                ExpectedFormulaList.Add(String.Format(ExpectedFormulaBase))
            Next

            ''セルの数式がすべての数式をリスト内で一致すればOK
            If Not IsSameFormulaA1(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("D"), answerSheetIndex, ExpectedFormulaList) Then
                Return False
            End If
            ExpectedFormulaList.Clear()
        Next
        Return True
    End Function


End Class
