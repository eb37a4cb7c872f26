Imports System.IO
Imports System.Reflection

Public Class MainTests

  <Fact>
  Public Sub ResultDatSavePathChangeMovesResultDataAndSavesSetting()
    ' oldDir is created, but newDir is only named and does not exist when the setting changes.
    Dim oldDir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
    Dim newDir = New DirectoryInfo(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
    File.WriteAllText(Path.Combine(oldDir.FullName, FileUtility.ResultDataFileName), "1-1-1 ○" & vbLf)
    Dim settings = Global.Zalrovan.Mos.Excel2019.My.MySettings.Default
    settings.ResultDatSavePath = oldDir.FullName

    ' 本体の Main が登録するのと同じ、Zalrovan.Mos.Excel2019 の Main.SettingsChanged を受け手にする
    Dim method = GetType(Global.Zalrovan.Mos.Excel2019.Main).GetMethod("SettingsChanged", BindingFlags.NonPublic Or BindingFlags.Static)
    ' The private shared SettingsChanged is bound by reflection to the event's delegate type. The
    ' Finally removes it from the singleton so later tests do not trigger it.
    Dim handler = DirectCast([Delegate].CreateDelegate(GetType(SettingUtility.ValueChangedEventHandler), method), SettingUtility.ValueChangedEventHandler)
    AddHandler SettingUtility.Instance.ValueChanged, handler
    Try
      SettingUtility.Instance.ResultDatSavePath = newDir.FullName
    Finally
      RemoveHandler SettingUtility.Instance.ValueChanged, handler
    End Try

    ' The data file must be moved, not copied, with its content unchanged. Reload then shows that
    ' the new path was saved, not only held in memory.
    Assert.False(File.Exists(Path.Combine(oldDir.FullName, FileUtility.ResultDataFileName)))
    Assert.Equal("1-1-1 ○" & vbLf, File.ReadAllText(Path.Combine(newDir.FullName, FileUtility.ResultDataFileName)))
    settings.Reload()
    Assert.Equal(newDir.FullName, settings.ResultDatSavePath)
  End Sub

End Class
