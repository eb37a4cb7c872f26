' Starts the Excel edition: it refuses a second instance, checks that Excel is installed, copies
' the saved user settings into the shared SettingUtility and then hands control to the core Main.
' Every exit from the Try quits the Office applications, whether an early return or a logged
' exception, and an unhandled UI thread exception also quits them and exits. Setting changes that
' SettingUtility raises later are written back to My.Settings and saved.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Main
  ' 体験版のフラグ
  Private Const IsTrial As Boolean = False

  ''' <summary>
  ''' アプリケーションの主開始ポイント。
  ''' </summary>
  <STAThread()>
  Public Shared Sub Main()

    ' 二重起動のチェック
    If Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1 Then
      ' The current process is counted too, so more than one means another instance with the same
      ' process name is running; this return comes before the Try, so no Office shutdown happens.
      MessageBox.Show(
        My.Resources.MessageDoubleBoot,
        My.Application.Info.Title,
        System.Windows.Forms.MessageBoxButtons.OK,
        System.Windows.Forms.MessageBoxIcon.Exclamation
      )
      Return
    End If

    Try
      'スレッド例外ハンドラを実装
      AddHandler Application.ThreadException, AddressOf Application_ThreadException

      'MOSのファイルアプリケーションチェック
      Dim validAppList As New List(Of String)
      validAppList.AddRange(My.Resources.CourseApplicationExtension.Split(","c))

      LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "Offceアプリ検出開始（起動時）", TraceEventType.Information)

      Dim mgr As AbstractOfficeManager = Excel16Manager.Instance
      ' When Excel is not found, startup stops here, but the Finally block still quits Office.
      If Not mgr.IsInstalledApplication() Then
        MessageBox.Show(
          My.Resources.MessageIsNotInstalledOfficeApplication,
          My.Application.Info.ProductName,
          System.Windows.Forms.MessageBoxButtons.OK,
          System.Windows.Forms.MessageBoxIcon.Error
        )
        Return
      End If
      LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "Offceアプリ検出終了（起動時）", TraceEventType.Information)

      Dim inst As SettingUtility = SettingUtility.Instance
      inst.SettingsButton_Visible = My.Settings.SettingsButton_Visible
      inst.ResultDatSavePath = My.Settings.ResultDatSavePath
      inst.UserName = My.Settings.UserName
      inst.LastUpdateVersion = My.Settings.LastUpdateVersion
      inst.UseStoreApp = My.Settings.UseStoreApp
      AddHandler inst.ValueChanged, AddressOf SettingsChanged

      ' 本体のMain呼び出し
      Zalrovan.Mos.Mos2019.Core.Main.Main(My.Application.CommandLineArgs, False, "")
    Catch ex As Exception
      LogUtility.WriteException(ex, TraceEventType.Critical, "Main Exception")
    Finally
      'アプリケーションを終了する
      QuitOfficeApplications()
    End Try
  End Sub

  Private Shared Sub QuitOfficeApplications()
    OfficeManagerFactory.Quit()
  End Sub

  Private Shared Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
    LogUtility.WriteException(e.Exception, TraceEventType.Critical, "Application_ThreadException Start")
    Try
      'アプリケーションが想定外に終了した時にOfficeプロセスを強制終了
      QuitOfficeApplications()
    Catch ex As Exception
      LogUtility.WriteException(ex, TraceEventType.Critical, "Application_ThreadException Quit")
    Finally
      ' Exit sits in Finally so it runs even if quitting Office throws.
      Application.Exit()
    End Try
  End Sub

  Private Shared Sub SettingsChanged(key As String, value As String)
    Dim setting = My.Settings
    If key.Equals("ResultDatSavePath") Then
      If Not String.IsNullOrWhiteSpace(setting.ResultDatSavePath) Then
        ' The old path is read before the new value is stored below, so result data moves from the
        ' old folder to the new one; with no old path set, nothing is moved.
        FileUtility.MoveResultData(New IO.DirectoryInfo(setting.ResultDatSavePath), New IO.DirectoryInfo(value))
      End If
    End If
    setting(key) = value
    setting.Save()

  End Sub

End Class
