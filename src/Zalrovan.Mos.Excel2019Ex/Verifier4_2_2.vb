' Checks a macro task. The workbook must list the macro named by TargetMacroName, and each sheet
' in TargetSheetNames must match the answer workbook in chosen cells and in the active cell of its
' first sheet view. VerifyInner picks where the macro list comes from by test mode, then hands
' each sheet to IsSameCells. The first failed check returns False.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier4_2_2
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 実行すべきマクロ名
    ''' </summary>
    Private Const TargetMacroName As String = "データ消去"
    ''' <summary>
    ''' チェックすべきシート名のリスト
    ''' </summary>
    Private Shared _targetSheetNames As List(Of String)
    ''' <summary>
    ''' Built on first read and kept in a shared field, so every instance of the class sees the same
    ''' one-entry list.
    ''' </summary>
    Private ReadOnly Property TargetSheetNames As List(Of String)
        Get
            If _targetSheetNames Is Nothing Then
                _targetSheetNames = New List(Of String)
                Call _targetSheetNames.Add("請求書")
            End If
            Return _targetSheetNames
        End Get
    End Property
    ''' <summary>
    ''' チェックすべきセル
    ''' </summary>
    Private Shared _targetCells As List(Of String)

    ''' <summary>
    ''' 検証実行⇒True
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' Practice mode reads the macro names from the work manager's last status. Any other mode
        ' takes the status stored for this task's project in the current RealTestContent.
        If Me.Mode = TestMode.Practice Then
            If Not Me.WorkOfficeManager.LastStatus.WorkBookMacroNames.Contains(TargetMacroName) Then
                Return False
            End If
        Else
            Dim content As RealTestContent = DirectCast(TestManager.Instance.CurrentTestContent, RealTestContent)
            ' DirectCast throws InvalidCastException rather than returning Nothing when the stored
            ' content is of another type.
            Dim lastStatus As Excel16Manager.Excel15Status = content.LastStatuses(Me.TaskRow.ProjectRow)

            If Not lastStatus.WorkBookMacroNames.Contains(TargetMacroName) Then
                Return False
            End If
        End If
        ' Every listed sheet must pass. With the single entry in the list, this loop runs once.
        For Each sheetName As String In TargetSheetNames
            If Not Me.IsSameCells(sheetName) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function IsSameCells(sheetName As String) As Boolean
        ' Both indexes are used only for the sheet view lookup below; the cell checks pass the
        ' sheet name itself.
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(sheetName)
        Dim answIndex As Integer = Me.AnswerDocument.GetSheetIndex(sheetName)
        If Not Me.IsSameString(sheetName, 4, "A") Then
            Return False
        End If
        ' After the single cell A4, rows 9 through 13 are checked in columns A and E, ten cells in
        ' all.
        For i As Integer = 9 To 13
            If Not Me.IsSameString(sheetName, i, "A") Then
                Return False
            End If
            If Not Me.IsSameString(sheetName, i, "E") Then
                Return False
            End If
        Next
        Dim workSheetView As SheetView = Me.WorkDocument.GetSheetViews(workIndex).GetFirstChild(Of SheetView)
        Dim answSheetView As SheetView = Me.AnswerDocument.GetSheetViews(answIndex).GetFirstChild(Of SheetView)

        Dim workSel As Selection = workSheetView.GetFirstChild(Of Selection)
        Dim answSel As Selection = answSheetView.GetFirstChild(Of Selection)
        ' A sheet view left at A1 has no selection element. Two missing selections match, and
        ' one missing fails.
        If workSel Is Nothing OrElse answSel Is Nothing Then
            Return workSel Is Nothing AndAlso answSel Is Nothing
        End If
        ' Only the active cell is compared; the rest of the selection is not looked at.
        If Not answSel.ActiveCell.Value.Equals(workSel.ActiveCell.Value) Then
            Return False
        End If
        Return True
    End Function
End Class
