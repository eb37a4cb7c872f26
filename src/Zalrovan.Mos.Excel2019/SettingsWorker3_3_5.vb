' Backs up, restores and resets one Excel registry value, ViewFixedFormat, together with PDF and
' XPS files named 料金表 in the user's Documents folder. The shared _userValues and _workValues
' fields hold a separate snapshot per mode, so BackupSettingsInner must run before
' RestoreSettingsInner for the same mode. RemoveBackupSettingsInner clears that snapshot, so a
' later restore does nothing. Files are copied to the backup work folder only in Work mode and are
' copied back on a Work restore, whereas a User restore deletes them from Documents. Resetting
' writes 1 to the registry value.
Imports System.IO

Imports Zalrovan.Mos.Mos2019.Core


''' <summary>
''' Excel2016：「3.3.5」独自処理
''' </summary>
Public Class SettingsWorker3_3_5
  Inherits AbstractSettingsWorker

  Private Const RealFileName As String = "料金表"
  Private Const PracticeFileName As String = "料金表"
  Private Const PdfExtension As String = ".pdf"
  Private Const XpsExtension As String = ".xps"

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
    Dim registryInfo = ExcelRegistry(Of Integer).ViewFixedFormat.GetRegistoryInfo
    Dim currentValue = New Values With {.ViewFixedFormat = registryInfo.Value}
    ' Only the snapshot for the given mode is replaced; in User mode the method returns right
    ' after this, so files are backed up only for Work.
    Select Case mode
      Case mode.User : _userValues = currentValue
      Case mode.Work : _workValues = currentValue
    End Select

    'レジストリ以外の項目の退避
    If mode = mode.User Then Return

    'ファイルのバックアップ
    Me.BackupFile(RealFileName)
    Me.BackupFile(PracticeFileName)

  End Sub

  ''' <summary>
  ''' バックアップ削除
  ''' </summary>
  Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    'バックアップ値を削除する
    Select Case mode
      ' A cleared snapshot makes the next RestoreSettingsInner for this mode return without
      ' touching the registry or the files.
      Case mode.User : _userValues = Nothing
      Case mode.Work : _workValues = Nothing
    End Select
  End Sub

  ''' <summary>
  ''' 初期設定の復元
  ''' </summary>
  Protected Overrides Sub RemoveSettingsInner()
    'Trueに設定する
    ExcelRegistry(Of Integer).ViewFixedFormat.SetValueToRegistry(1)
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

    ' Without a snapshot, neither the registry value nor the files are restored.
    If values Is Nothing Then
      Return
    End If

    'レジストリの復元
    ExcelRegistry(Of Integer).ViewFixedFormat.SetValueToRegistry(values.ViewFixedFormat)

    'レジストリ以外の項目の復元
    Select Case mode
      Case mode.User
        'ユーザーバックアップの時は、パスが変わるため復元元のファイルを削除
        Me.DeleteFile(RealFileName)
        Me.DeleteFile(PracticeFileName)
      Case mode.Work
        'ファイルの復元
        Me.RestoreFile(RealFileName)
        Me.RestoreFile(PracticeFileName)
    End Select
  End Sub

  ''' <summary>
  ''' ファイルの削除
  ''' </summary>
  ''' <param name="fileName">対象ファイル名(拡張子なし)</param>
  Private Sub DeleteFile(fileName As String)
    'ドキュメントの取得
    Dim personalDir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
    'PDF
    Dim name As String = Path.GetFileNameWithoutExtension(fileName) + PdfExtension
    ' For 料金表 the searched names are 料金表.pdf and later 料金表.xps; with no wildcard the pattern
    ' matches only that exact file, so a missing file means no iteration.
    For Each item In personalDir.GetFiles(name)
      FileUtility.DeleteFile(item)
    Next
    'XPS
    Dim nameXps As String = Path.GetFileNameWithoutExtension(fileName) + XpsExtension
    For Each item In personalDir.GetFiles(nameXps)
      FileUtility.DeleteFile(item)
    Next
  End Sub

  ''' <summary>
  ''' ファイルの復元
  ''' </summary>
  ''' <param name="fileName">対象ファイル名(拡張子なし)</param>
  Private Sub RestoreFile(fileName As String)
    ' Without the backup work folder nothing is copied; the folder is not created here.
    If Not Me.GetBackupWorkPath.Exists Then
      Return
    End If

    'コピー先
    Dim personalDir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))

    'PDF
    Dim name As String = Path.GetFileNameWithoutExtension(fileName) + PdfExtension
    For Each fileItem In Me.GetBackupWorkPath.GetFiles(name)
      'コピー先ディレクトリ
      Dim dstFile = New FileInfo(System.IO.Path.Combine(personalDir.FullName, fileItem.Name))
      If Not fileItem.Exists Then
        Continue For
      End If

      ' The read-only flag is cleared on the backup copy before CopyTo, which overwrites any file
      ' of the same name in Documents.
      If fileItem.IsReadOnly Then
        fileItem.IsReadOnly = False
      End If
      fileItem.CopyTo(dstFile.FullName, True)
    Next

    'XPS
    Dim nameXps As String = Path.GetFileNameWithoutExtension(fileName) + XpsExtension
    For Each fileItem In Me.GetBackupWorkPath.GetFiles(nameXps)
      'コピー先ディレクトリ
      Dim dstFile = New FileInfo(System.IO.Path.Combine(personalDir.FullName, fileItem.Name))
      If Not fileItem.Exists Then
        Continue For
      End If

      If fileItem.IsReadOnly Then
        fileItem.IsReadOnly = False
      End If
      fileItem.CopyTo(dstFile.FullName, True)
    Next

  End Sub

  ''' <summary>
  ''' ファイルのバックアップ
  ''' </summary>
  ''' <param name="fileName">対象ファイル名(拡張子なし)</param>
  Private Sub BackupFile(fileName As String)
    ' When the backup work folder is missing, the backup is skipped silently, and RestoreFile
    ' likewise copies nothing later.
    If Not Me.GetBackupWorkPath.Exists Then
      Return
    End If

    'コピー元
    Dim personalDir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))

    'PDF
    Dim name As String = Path.GetFileNameWithoutExtension(fileName) + PdfExtension
    For Each fileItem In personalDir.GetFiles(name)
      'コピー先ディレクトリ
      Dim dstFile = New FileInfo(System.IO.Path.Combine(Me.GetBackupWorkPath.FullName, fileItem.Name))
      If Not fileItem.Exists Then
        Continue For
      End If

      ' This clears the read-only flag on the user's original file in Documents, not only on the
      ' backup.
      If fileItem.IsReadOnly Then
        fileItem.IsReadOnly = False
      End If
      ' Overwrite is True, so a second backup replaces the copy from an earlier one.
      fileItem.CopyTo(dstFile.FullName, True)
    Next

    'XPS
    Dim nameXps As String = Path.GetFileNameWithoutExtension(fileName) + XpsExtension
    For Each fileItem In personalDir.GetFiles(nameXps)
      'コピー先ディレクトリ
      Dim dstFile = New FileInfo(System.IO.Path.Combine(Me.GetBackupWorkPath.FullName, fileItem.Name))
      If Not fileItem.Exists Then
        Continue For
      End If

      If fileItem.IsReadOnly Then
        fileItem.IsReadOnly = False
      End If
      fileItem.CopyTo(dstFile.FullName, True)
    Next

  End Sub

  ''' <summary>
  ''' Values
  ''' </summary>
  Private Class Values
    ''' <summary>
    ''' Holds the raw integer read from the registry, written back unchanged on restore.
    ''' </summary>
    Public ViewFixedFormat As Integer
  End Class

End Class
