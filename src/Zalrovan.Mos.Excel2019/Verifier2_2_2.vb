' Checks the merged cell on sheet 案内. VerifyInner requires the work sheet to exist and to hold the
' merge A13:B13. Cells A13, B13 and C13 must then match the answer workbook in cell style and
' alignment. VerifyInnerMistake checks the neighbouring cells A12 and A14 the same way.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_2_2
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "案内"
    Const TargetMergeCell As String = "A13:B13"

    ''' <summary>
    ''' Shared across instances and built lazily on first read. Nothing in this class changes it
    ''' afterwards.
    ''' </summary>
    Private Shared _targetColumnLetterList As List(Of String)
    Private ReadOnly Property TargetColumnLetterList As List(Of String)
        Get
            If _targetColumnLetterList Is Nothing Then
                _targetColumnLetterList = New List(Of String) From {
                                    "A",
                                    "B",
                                    "C"
                                    }
            End If
            Return _targetColumnLetterList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index is taken as a missing work sheet; the answer index is not tested here.
        If workSheetIndex < 0 Then
            Return False
        End If

        ' The merge is looked up by its range text. Without it, no cell comparison is made.
        If WorkDocument.GetMergeCell(workSheetIndex, TargetMergeCell) Is Nothing Then
            Return False
        End If

        ' C13 lies outside the merged A13:B13 yet is compared as well. Each column letter is
        ' turned into a column number for row 13.
        For Each columnLetter In TargetColumnLetterList
            ''A13のfont
            If Not IsSameCellStyle(workSheetIndex, 13, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex) Then
                Return False
            End If
            ''A13の配置
            If Not IsSameCellAlignment(workSheetIndex, 13, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex) Then
                Return False
            End If
        Next

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ''A列 A12
        If Not IsSameCellStyle(workSheetIndex, 12, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex) Then
            Return False
        End If
        ' Here the cells above and below the merge are compared, so formatting that spilled onto
        ' A12 or A14 is caught.
        If Not IsSameCellAlignment(workSheetIndex, 12, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex) Then
            Return False
        End If

        ''A列 A14
        If Not IsSameCellStyle(workSheetIndex, 14, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex) Then
            Return False
        End If
        If Not IsSameCellAlignment(workSheetIndex, 14, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function

End Class
