Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパート問題 2.5.2 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_5_2
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

    ''' <summary>
    ''' マクロの名前
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetMacroName As String = "小学生ビギナー"

    ''' <summary>
    ''' 対象のシート名のリスト
    ''' </summary>
    Private Shared _targetSheetNames As List(Of String)
    ''' <summary>
    ''' 対象のシート名のリスト
    ''' </summary>
    Private ReadOnly Property TargetSheetNames() As List(Of String)
        Get
            ' The list is shared by all instances and built once on first access.
            If _targetSheetNames Is Nothing Then
                _targetSheetNames = New List(Of String)
                ' Sheet names must match exactly, including the full-width parentheses.
                _targetSheetNames.Add("秋葉原教室（小学生、ビギナー）")
                _targetSheetNames.Add("横浜教室（小学生、ビギナー）")
            End If
            Return _targetSheetNames
        End Get
    End Property

    ''' <summary>
    ''' 対象のセルのリスト
    ''' </summary>
    Private Shared _targetCells As List(Of String)

#End Region

    ''' <summary>
    ''' 小学生ビギナーマクロが実行されているか、オートフィルターが設定されているか
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' In practice mode the macro names come from WorkOfficeManager.LastStatus. Otherwise they
        ' come from the current test's status for this task's project row.
        Dim realTestContent As RealTestContent
        Dim excelStatus As Excel16Manager.Excel15Status

        'バージョン整備に伴い、ProjectRowで状態を取得するように変更
        If Me.Mode = TestMode.Practice Then

            'マクロが含まれているか
            If WorkOfficeManager.LastStatus.WorkBookMacroNames.Contains(TargetMacroName) = False Then
                Return False
            End If

        Else
            '実行時は最新の状態を取得する
            realTestContent = CType(TestManager.Instance.CurrentTestContent, RealTestContent)
            ' CType throws if the current test content is not a RealTestContent.
            excelStatus = realTestContent.LastStatuses(Me.TaskRow.ProjectRow)

            ' If no status was recorded for this project, the check fails.
            If excelStatus Is Nothing Then
                Return False
            End If

            'マクロが含まれているか
            If excelStatus.WorkBookMacroNames.Contains(TargetMacroName) = False Then
                Return False
            End If

        End If


        ' Both classroom sheets must have an auto filter matching the answer.
        For Each sheetName In TargetSheetNames
            'シートは存在するか
            Dim sheetIndex As Integer = Me.WorkDocument.GetSheetIndex(sheetName)
            Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(sheetName)

            'オートフィルターはかかっているか
            If Me.IsSameAutoFilter(sheetIndex, answerSheetIndex) = False Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
