' Checks cell D4 on the 料金計算 sheet for a SWITCH formula that maps C4's 一般, 会員 and 学生 to 1, 2 and
' 3. Any order of the three pairs is accepted, with or without surrounding braces. The list is
' built lazily into a Shared field on first access. VerifyInner requires both workbooks to contain
' the sheet before comparing.
Imports System.Collections.Generic

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 料金計算シートの設定を確認します.
''' </summary>
Public Class Verifier3_3_2
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' チェック対象のシート名
    ''' </summary>
    Private Const TargetSheetName As String = "料金計算"

    ''' <summary>
    ''' Shared across instances and built on first use by ExpectedFormulaBaseList.
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)

    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            ' The _xlfn. prefix is how the file format stores functions newer than the base
            ' function set, so the stored text contains it.
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                '会員種別の入力順は複数考えられる
                _expectedFormulaBaseList.Add("_xlfn.SWITCH(C4,""一般"",1,""会員"",2,""学生"",3)")
                ' Together with the line above, these six lines cover all 3×2×1 orderings of the
                ' three case/result pairs.
                _expectedFormulaBaseList.Add("_xlfn.SWITCH(C4,""一般"",1,""学生"",3,""会員"",2)")
                _expectedFormulaBaseList.Add("_xlfn.SWITCH(C4,""会員"",2,""一般"",1,""学生"",3)")
                _expectedFormulaBaseList.Add("_xlfn.SWITCH(C4,""会員"",2,""学生"",3,""一般"",1)")
                _expectedFormulaBaseList.Add("_xlfn.SWITCH(C4,""学生"",3,""一般"",1,""会員"",2)")
                _expectedFormulaBaseList.Add("_xlfn.SWITCH(C4,""学生"",3,""会員"",2,""一般"",1)")

                '配列数式の可能性も検討
                _expectedFormulaBaseList.Add("{_xlfn.SWITCH(C4,""一般"",1,""会員"",2,""学生"",3)}")
                ' The same six orderings wrapped in braces, for the case where the formula is
                ' stored as an array formula.
                _expectedFormulaBaseList.Add("{_xlfn.SWITCH(C4,""一般"",1,""学生"",3,""会員"",2)}")
                _expectedFormulaBaseList.Add("{_xlfn.SWITCH(C4,""会員"",2,""一般"",1,""学生"",3)}")
                _expectedFormulaBaseList.Add("{_xlfn.SWITCH(C4,""会員"",2,""学生"",3,""一般"",1)}")
                _expectedFormulaBaseList.Add("{_xlfn.SWITCH(C4,""学生"",3,""一般"",1,""会員"",2)}")
                _expectedFormulaBaseList.Add("{_xlfn.SWITCH(C4,""学生"",3,""会員"",2,""一般"",1)}")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Both sheets must exist, unlike verifiers that only guard the work index.
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

        '数式の確認.
        If Not Me.IsSameFormulaA1(workSheetIndex, 4, "D", answerSheetIndex, Me.ExpectedFormulaBaseList) Then
            ' This overload takes the column as the letter "D" rather than a column number.
            Return False
        End If

        Return True
    End Function
End Class
