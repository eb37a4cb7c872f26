Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Checks E4:E18 on 合否判定 for the combined IF, AND and OR pass/fail formula.
''' </summary>
Public Class Verifier5_6_4 : Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "合否判定"

    ''' <summary>
    ''' {0} is replaced by the row number, so each row from 4 to 18 is compared with its own B, C, D
    ''' formula, in the stored form without "=". Doubled quotes are escaped single quotes, and
    ''' literal braces added here would need doubling.
    ''' </summary>
    Private ExpectedPatternList As New List(Of String)({"IF(AND(B{0}>=240,OR(C{0}=""A"",D{0}=""A"")),""合格"",""不合格"")"})

    ''' <summary>
    ''' 組み合わせて数式が追加されていることを確認する
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        '作成者が入力したシートがあるか
        If Not workSheetIndex >= 0 Then
            Return False
        End If

        ' Rows 4 to 18 of column E, 15 cells.
        For rowNum = 4 To 18
            Dim expectedList As New List(Of String)

            For Each expectedPattern In Me.ExpectedPatternList
                expectedList.Add(String.Format(expectedPattern, rowNum))
            Next

            If Not Me.IsSameFormulaA1(workSheetIndex, rowNum, "E", answerSheetIndex, expectedList) Then
                Return False
            End If
        Next

        Return True

    End Function


    ''' <summary>
    ''' ミスした時
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        '作成者が入力したシートがあるか
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        ' The mistake check compares the formula and text in E19 and F18 with the answer. These
        ' cells lie just below and to the right of E4:E18.
        If Not IsSameFormulaA1(workSheetIndex, 19, "E", answerSheetIndex, Nothing) Then
            Return False
        End If

        If Not IsSameString(workSheetIndex, answerSheetIndex, 19, "E", AbstractSpreadsheetVerifier.SheetIndexType.Work) Then
            Return False
        End If

        If Not IsSameFormulaA1(workSheetIndex, 18, "F", answerSheetIndex, Nothing) Then
            Return False
        End If

        If Not IsSameString(workSheetIndex, answerSheetIndex, 18, "F", AbstractSpreadsheetVerifier.SheetIndexType.Work) Then
            Return False
        End If


        Return True

    End Function
End Class
