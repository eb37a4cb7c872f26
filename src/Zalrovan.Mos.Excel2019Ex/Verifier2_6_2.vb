' Checks Watch Window entries in the store workbook. The main check requires the cell watches on
' each of the three store sheets to match the answer, tested in order, with the first failure
' returning False. The second check walks every sheet in the work book and fails if any sheet
' other than those three carries a cellWatches element.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパート問題 2.6.2 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_6_2
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

    ''' <summary>
    ''' 保護が解除される予定のシート名 1
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetSheetName_1 As String = "南青山店"
    ''' <summary>
    ''' 保護が解除される予定のシート名 2
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetSheetName_2 As String = "西新宿店"

    Private Const TargetSheetName_3 As String = "自由が丘店"

#End Region

    ' OK例
    Protected Overrides Function VerifyInner() As Boolean
        ' The ElseIf chain stops at the first sheet whose watches differ, so the later sheets are
        ' not checked.
        If Not Me.IsSameCellWathes(TargetSheetName_1) Then
            Return False
        ElseIf Not Me.IsSameCellWathes(TargetSheetName_2) Then
            Return False
        ElseIf Not Me.IsSameCellWathes(TargetSheetName_3) Then
            Return False
        End If
        Return True
    End Function

    ' NG例
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim sheetNames As List(Of String) = Me.WorkDocument.GetSheetNames()
        For Each sheetName In sheetNames
            If sheetName.Equals(TargetSheetName_1) OrElse sheetName.Equals(TargetSheetName_2) Then
                ' 問題なし
            ElseIf sheetName.Equals(TargetSheetName_3) Then
                ' 問題なし：自由が丘店は、セルの保護の解除は不要。
            Else
                ' Any sheet outside the three names may not hold watches; e.g. a watch placed on a
                ' fourth sheet makes this return False.
                Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(sheetName)
                Dim workWorksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet = Me.WorkDocument.GetWorkSheet(workSheetIndex)
                ' 強制的にウォッチウィンドウ(CellWatches)があることを失敗とする
                Dim workCellWatches As DocumentFormat.OpenXml.Spreadsheet.CellWatches = _
                    workWorksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.CellWatches).FirstOrDefault
                If workCellWatches IsNot Nothing Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

End Class
