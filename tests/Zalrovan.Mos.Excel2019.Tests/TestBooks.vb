Imports System.IO
Imports ClosedXML.Excel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' テスト用のコースとブックを作る。コースのデータフォルダは一時フォルダ、結果データの保存先も一時フォルダ。
''' </summary>
Friend Module TestBooks

  Friend Function MakeCourse(verifierType As Type) As Course
    ' Each call makes a new randomly named folder under the temp path, so tests never share course
    ' data or result files.
    Dim data = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
    ' This is set on the shared SettingUtility.Instance before the course is built, and every test
    ' changes it, which is why the assembly attribute above turns off parallel test runs.
    SettingUtility.Instance.ResultDatSavePath = Path.Combine(data.FullName, "Result")
    Dim result = Course.FromAssembly(verifierType.Assembly, data)
    ' The course folder is created here so that tests can write their answer books and exercise
    ' books into it.
    result.Folder.Create()
    Return result
  End Function

  Friend Function GetTask(course As Course, name As String) As TaskRow
    ' First throws if no task has this name, so a mistyped task name fails the test at once.
    Return course.Tasks.First(Function(t) t.Name = name)
  End Function

  ''' <summary>課題を練習で始め、受験者の操作の代わりに saveLearnerBook でドキュメントフォルダのブックを書き換えて採点する</summary>
  Friend Function Practise(task As TaskRow, fileName As String, saveLearnerBook As Action(Of String)) As Boolean
    Dim practice As New PracticeTestContent(task)
    practice.Start()
    ' The book is written after Start and before Grade, in place of the learner's own edits.
    saveLearnerBook(PersonalFile(fileName))
    ' Grade returns results keyed by task, and only this task's result is taken.
    Dim result = practice.Grade()(task)
    ' The learner book is removed so a later Practise with the same file name starts clean; it is
    ' only reached if Grade does not throw.
    File.Delete(PersonalFile(fileName))
    Return result
  End Function

  ''' <summary>ドキュメントフォルダのファイル</summary>
  Friend Function PersonalFile(name As String) As String
    Return Path.Combine(FileUtility.GetPersonalDirectory().FullName, name)
  End Function

  ''' <summary>シート 1 枚のブックを保存する。fill でシートを作る</summary>
  Friend Sub SaveBook(path As String, sheetName As String, fill As Action(Of IXLWorksheet))
    Using book As New XLWorkbook()
      ' The sheet is added before fill runs, so fill only writes content, and the saved book has
      ' just this one sheet.
      fill(book.Worksheets.Add(sheetName))
      book.SaveAs(path)
    End Using
  End Sub

  ''' <summary>結果データの行</summary>
  Friend Function ResultLines() As String()
    ' ReadAllLines throws if no result data file has been written yet.
    Return File.ReadAllLines(Path.Combine(FileUtility.GetResultDataDirectory().FullName, FileUtility.ResultDataFileName))
  End Function

End Module
