' Checks the fill-down formulas in column B of the target sheet. VerifyInner requires each row
' from 6 to 42 to hold one of four equivalent formulas: each takes column A when it is not empty
' and otherwise carries on the value from column B one row up. VerifyInnerMistake compares the
' boundary rows 5 and 43 with the answer instead.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_6_1
    Inherits AbstractSpreadsheetVerifier

    '20200621 diffに対応してインデックス指定 MOSEX19-1675
    Private Const TargetSheetName As String = "入会者数"
    Protected Overrides Function VerifyInner() As Boolean
        'ワークブック内のシートの位置の取得
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(Verifier4_6_1.TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(Verifier4_6_1.TargetSheetName)

        If workIndex < 0 Then
            Return False
        End If

        ' For row 6 the accepted formulas are IF(NOT(A6=""),A6,B5), IF(ISBLANK(A6),B5,A6),
        ' IF(A6="",OFFSET(B6,-1,0),A6) and IF(A6<>"",A6,OFFSET(B6,-1,0)). The list is passed to
        ' IsSameFormulaA1 as the alternatives for that row.
        For rowIndex As Integer = 6 To 42
            Dim formulaList = New List(Of String)
            formulaList.Add(String.Format("IF(NOT(A{0}=""""),A{0},B{1})", rowIndex, rowIndex - 1))
            formulaList.Add(String.Format("IF(ISBLANK(A{0}),B{1},A{0})", rowIndex, rowIndex - 1))
            formulaList.Add(String.Format("IF(A{0}="""",OFFSET(B{0},-1,0),A{0})", rowIndex))
            formulaList.Add(String.Format("IF(A{0}<>"""",A{0},OFFSET(B{0},-1,0))", rowIndex))
            If Not IsSameFormulaA1(workIndex, rowIndex, "B", answerIndex, formulaList) Then
                Return False
            End If
        Next

        Return True

    End Function
    ''' <summary>
    ''' Compares cells just outside the loop range: the values of B5 and B43, and the formula of
    ''' B43.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        'ワークブック内のシートの位置の取得
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(Verifier4_6_1.TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(Verifier4_6_1.TargetSheetName)

        If workIndex < 0 Then
            Return False
        End If

        '20191205 修正 MOSEX19-955
        If Not IsSameString(workIndex, answerIndex, 5, "B", AbstractSpreadsheetVerifier.SheetIndexType.Index) Then
            Return False
        End If
        '20191205 修正 MOSEX19-956
        If Not IsSameString(workIndex, answerIndex, 43, "B", AbstractSpreadsheetVerifier.SheetIndexType.Index) Then
            Return False
        End If
        ' No list of alternatives is passed here, unlike the loop in VerifyInner.
        If Not IsSameFormulaA1(workIndex, 43, "B", answerIndex, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class
