' 問題5.3.4
Public Class Verifier5_3_4
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractSpreadsheetVerifier

    ' 操作対象のシート名
    Private Const TargetSheetName As String = "友の会名簿"

    ' 値の比較
    Protected Overrides Function VerifyInner() As Boolean
        ' Both indices are looked up by sheet name, one in the work workbook and one in the answer
        ' workbook. Only the work index is checked before the comparisons.
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative work index is treated as invalid, so the result is NG before any cell is
        ' read.
        If workSheetIdx < 0 Then  '不正
            Return False
        End If
        ' 操作対象のセル一覧
        For rowIndex As Integer = 4 To 86
            ' Rows 4 to 86 are compared across columns A to J: 83 rows times 10 columns gives 830
            ' cells. The first differing string returns False, so cells after it are never read.
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "A") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "B") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "C") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "D") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "E") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "F") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "G") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "H") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "I") Then
                Return False
            End If
            If Not IsSameString(workSheetIdx, answerSheetIdx, rowIndex, "J") Then
                Return False
            End If
        Next rowIndex

        ' Reached only when all 830 cells matched the answer sheet.
        Return True
    End Function
End Class
