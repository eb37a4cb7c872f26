' Backs up, restores and resets the Excel registry value AutoExpandListRange, keeping one snapshot
' per mode in the shared _userValues and _workValues fields. A restore uses the snapshot that
' BackupSettingsInner took for the same mode. It does nothing if no snapshot exists or if
' RemoveBackupSettingsInner cleared it. Resetting writes 1, and no files are involved.
Imports Zalrovan.Mos.Mos2019.Core


''' <summary>
''' Excel2016：「5.2.2　表ツールでデータを自動拡張する」独自処理
''' </summary>
Public Class SettingsWorker5_2_2
  Inherits AbstractSettingsWorker

  ''' <summary>
  ''' ユーザーバックアップ値
  ''' </summary>
  Private Shared _userValues As Values

  ''' <summary>
  ''' 作業バックアップ値
  ''' </summary>
  Private Shared _workValues As Values

  ''' <summary>
  ''' バックアップ
  ''' </summary>
  Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)

    'レジストリから現在の値を取得する
    Dim registryInfo = ExcelRegistry(Of Integer).AutoExpandListRange.GetRegistoryInfo
    Dim currentValue = New Values With {.AutoExpandListRange = registryInfo.Value}
    Select Case mode
      ' A second backup in the same mode replaces the earlier snapshot.
      Case mode.User : _userValues = currentValue
      Case mode.Work : _workValues = currentValue
    End Select

  End Sub

  ''' <summary>
  ''' バックアップ削除
  ''' </summary>
  Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    'バックアップ値を削除する
    Select Case mode
      Case mode.User : _userValues = Nothing
      Case mode.Work : _workValues = Nothing
    End Select
  End Sub

  ''' <summary>
  ''' 初期設定の復元
  ''' </summary>
  Protected Overrides Sub RemoveSettingsInner()
    'Trueに設定する
    ExcelRegistry(Of Integer).AutoExpandListRange.SetValueToRegistry(1)
  End Sub

  ''' <summary>
  ''' 設定の復元
  ''' </summary>
  ''' <param name="mode"></param>
  Protected Overrides Sub RestoreSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    Dim values As Values = Nothing
    Select Case mode
      Case mode.User : values = _userValues
      Case mode.Work : values = _workValues
    End Select

    ' No snapshot for this mode means the registry value is left as it is.
    If values Is Nothing Then
      Return
    End If

    'レジストリの復元
    ExcelRegistry(Of Integer).AutoExpandListRange.SetValueToRegistry(values.AutoExpandListRange)

  End Sub

  ''' <summary>
  ''' Values
  ''' </summary>
  Private Class Values
    ''' <summary>
    ''' Raw registry integer, written back as is.
    ''' </summary>
    Public AutoExpandListRange As Integer
  End Class

End Class
