Imports System.IO

''' <summary>
''' Excel 2019 コースの課題の設定クラス (SettingsWorker3_3_5、SettingsWorker5_2_2)。
''' </summary>
Public Class SettingsWorkerTests

  <Fact>
  Public Sub PractisingTask5_2_2SetsAutoExpandAndPutsTheLearnersValueBack()
    ' The registry value starts at 0, which stands for the learner's own setting.
    Dim registry = ExcelRegistry(Of Integer).AutoExpandListRange
    registry.SetValueToRegistry(0)
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019.SettingsWorker5_2_2))
    SaveBook(Path.Combine(course.Folder.FullName, "e5-2-2.xlsx"), "表", Sub(s) s.Cell(1, 1).Value = "表")

    Dim practice As New PracticeTestContent(GetTask(course, "5-2-2"))
    ' Starting the practice sets AutoExpandListRange to 1, and grading puts the learner's 0 back.
    practice.Start()
    Assert.Equal(1, registry.GetRegistoryInfo().Value)
    practice.Grade()
    Assert.Equal(0, registry.GetRegistoryInfo().Value)
    File.Delete(PersonalFile("e5-2-2.xlsx"))
  End Sub

  <Fact>
  Public Sub Task3_3_5ExportsAreRestoredInWorkModeAndRemovedInUserMode()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019.SettingsWorker3_3_5))
    Dim worker = AbstractSettingsWorker.GetSettingsWorker(GetTask(course, "3-3-5"))
    Dim pdf = PersonalFile("料金表.pdf")
    Dim xps = PersonalFile("料金表.xps")
    File.WriteAllText(pdf, "pdf")
    File.WriteAllText(xps, "xps")

    ' The Work backup captures both exports. After the pdf is changed and the xps deleted, the
    ' Work restore brings back both original contents.
    worker.BackupSettings(AbstractSettingsWorker.RestoreMode.Work)
    File.WriteAllText(pdf, "changed")
    File.Delete(xps)
    worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.Work)
    Assert.Equal("pdf", File.ReadAllText(pdf))
    Assert.Equal("xps", File.ReadAllText(xps))

    ' In User mode the backup and restore leave neither export file. The last two calls discard
    ' the backups of both modes.
    worker.BackupSettings(AbstractSettingsWorker.RestoreMode.User)
    worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.User)
    Assert.False(File.Exists(pdf))
    Assert.False(File.Exists(xps))
    worker.RemoveBackupSettings(AbstractSettingsWorker.RestoreMode.Work)
    worker.RemoveBackupSettings(AbstractSettingsWorker.RestoreMode.User)
  End Sub

End Class
