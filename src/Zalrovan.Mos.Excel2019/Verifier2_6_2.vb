Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Passes when every sparkline in H6:H37 of the target sheet matches the answer; VerifyInnerMistake
''' separately compares the two cells just outside that range.
''' </summary>
Public Class Verifier2_6_2
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "緑町注文数"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A missing work sheet fails before any row is compared.
        If workSheetIndex < 0 Then Return False

        'H列（6～37行目）のスパークライン
        For RowIdx As Integer = 6 To 37
            ' Rows are checked in order, and the first mismatch ends the loop, so a mismatch at H6
            ' returns False without reading H7 to H37.
            If Not IsSameSparkLine(workSheetIndex, answerSheetIndex, RowIdx, "H") Then
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Cells H5 and H38, just outside the table, must match the answer in both value and sparkline.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' The indexes are looked up again because this override shares no state with VerifyInner.
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '表の外側（5行目、38行目）の値
        If Not IsSameString(workSheetIndex, answerSheetIndex, 5, "H") Then
            Return False
        End If
        If Not IsSameString(workSheetIndex, answerSheetIndex, 38, "H") Then
            Return False
        End If

        '表の外側（5行目、38行目）のスパークライン
        If Not IsSameSparkLine(workSheetIndex, answerSheetIndex, 5, "H") Then
            Return False
        End If
        If Not IsSameSparkLine(workSheetIndex, answerSheetIndex, 38, "H") Then
            Return False
        End If

        Return True
    End Function
End Class
