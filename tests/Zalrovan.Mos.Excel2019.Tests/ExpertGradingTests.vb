Imports System.IO
Imports OfficeOpenXml

''' <summary>
''' Expert コースの課題を、プログラムと同じく練習 (PracticeTestContent) で始めて採点する。
''' </summary>
Public Class ExpertGradingTests

  <Fact>
  Public Sub FormulaTaskAcceptsAListedFormOtherThanTheAnswers()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier3_3_2))
    Dim task = GetTask(course, "3-3-2")
    SaveBook(course.GetAnswerFile(task.ProjectRow).FullName, "料金計算", Sub(s) s.Cell("D4").FormulaA1 = "_xlfn.SWITCH(C4,""一般"",1,""会員"",2,""学生"",3)")
    SaveBook(Path.Combine(course.Folder.FullName, "e3-3-2.xlsx"), "料金計算", Sub(s) s.Cell("C4").Value = "一般")

    Assert.True(Practise(task, "e3-3-2.xlsx", Sub(p) SaveBook(p, "料金計算", Sub(s) s.Cell("D4").FormulaA1 = "_xlfn.SWITCH(C4,""学生"",3,""会員"",2,""一般"",1)")))
    Assert.False(Practise(task, "e3-3-2.xlsx", Sub(p) SaveBook(p, "料金計算", Sub(s) s.Cell("D4").FormulaA1 = "IF(C4=""一般"",1,2)")))
  End Sub

  ''' <summary>請求書シートのブック。macroName があれば VBA の標準モジュールにそのマクロを書く (.xlsm)</summary>
  Private Shared Sub SaveInvoice(path As String, macroName As String)
    Using package As New ExcelPackage()
      Dim sheet = package.Workbook.Worksheets.Add("請求書")
      sheet.Cells("A4").Value = "御中"
      sheet.View.ActiveCell = "B5"
      If macroName IsNot Nothing Then
        package.Workbook.CreateVBAProject()
        package.Workbook.VbaProject.Modules.AddModule("Module1").Code = "Sub " & macroName & "()" & vbCrLf & "    Range(""A9:E13"").ClearContents" & vbCrLf & "End Sub" & vbCrLf
      End If
      package.SaveAs(New FileInfo(path))
    End Using
  End Sub

  <Fact>
  Public Sub MacroTaskReadsTheMacroNamesOfTheSavedXlsmThroughExcel()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier4_2_2))
    Dim task = GetTask(course, "4-2-2")
    SaveInvoice(course.GetAnswerFile(task.ProjectRow).FullName, Nothing)
    SaveInvoice(Path.Combine(course.Folder.FullName, "e4-2-2.xlsm"), Nothing)

    Assert.True(Practise(task, "e4-2-2.xlsm", Sub(p) SaveInvoice(p, "データ消去")))
    Assert.Contains("データ消去", Excel16Manager.Instance.LastStatus.WorkBookMacroNames)
    Assert.False(Practise(task, "e4-2-2.xlsm", Sub(p) SaveInvoice(p, "消去")))
  End Sub

  ''' <summary>アンケートデータシートの F1:J1048576 に 1 から 5 の整数の入力規則を置いたブック。errorMessage が Nothing ならエラーメッセージを書かない</summary>
  Private Shared Sub SaveValidation(path As String, errorMessage As String)
    Using package As New ExcelPackage()
      Dim rule = package.Workbook.Worksheets.Add("アンケートデータ").DataValidations.AddIntegerValidation("F1:J1048576")
      rule.Operator = DataValidation.ExcelDataValidationOperator.between
      rule.Formula.Value = 1
      rule.Formula2.Value = 5
      If errorMessage IsNot Nothing Then rule.Error = errorMessage
      package.SaveAs(New FileInfo(path))
    End Using
  End Sub

  <Fact>
  Public Sub DataValidationTaskComparesAMissingErrorMessageAsAnEmptyOne()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier2_3_3))
    Dim task = GetTask(course, "2-3-3")
    SaveValidation(course.GetAnswerFile(task.ProjectRow).FullName, Nothing)
    SaveValidation(Path.Combine(course.Folder.FullName, "e2-3-3.xlsx"), Nothing)

    Assert.True(Practise(task, "e2-3-3.xlsx", Sub(p) SaveValidation(p, Nothing)))
    Assert.False(Practise(task, "e2-3-3.xlsx", Sub(p) SaveValidation(p, "1 から 5 を入力")))
  End Sub

  ''' <summary>個人成績シートに拡張グラフ (cx) を置いたブック。withPicture なら描画の最初の部品を画像にする</summary>
  Private Shared Sub SaveChartEx(path As String, withPicture As Boolean)
    SaveBook(path, "個人成績", Sub(s) s.Cell("A1").Value = "氏名")
    Using book = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(path, True)
      Dim drawing = book.WorkbookPart.WorksheetParts.First().AddNewPart(Of DocumentFormat.OpenXml.Packaging.DrawingsPart)()
      drawing.WorksheetDrawing = New DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing()
      If withPicture Then drawing.AddImagePart(DocumentFormat.OpenXml.Packaging.ImagePartType.Png).FeedData(New MemoryStream(New Byte() {137, 80, 78, 71}))
      Using writer As New StreamWriter(drawing.AddNewPart(Of DocumentFormat.OpenXml.Packaging.ExtendedChartPart)().GetStream())
        writer.Write("<cx:chartSpace xmlns:cx=""http://schemas.microsoft.com/office/drawing/2014/chartex"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><cx:chartData><cx:data id=""0""/></cx:chartData>" &
          "<cx:chart><cx:title><cx:tx><cx:rich><a:p><a:r><a:t>成績</a:t></a:r></a:p></cx:rich></cx:tx></cx:title><cx:plotArea><cx:plotAreaRegion><cx:series layoutId=""funnel""/></cx:plotAreaRegion></cx:plotArea></cx:chart></cx:chartSpace>")
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub ChartExTaskFindsTheChartBehindAPicture()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier2_4_3))
    Dim task = GetTask(course, "2-4-3")
    SaveChartEx(course.GetAnswerFile(task.ProjectRow).FullName, False)
    SaveBook(Path.Combine(course.Folder.FullName, "e2-4-3.xlsx"), "個人成績", Sub(s) s.Cell("A1").Value = "氏名")

    Assert.True(Practise(task, "e2-4-3.xlsx", Sub(p) SaveChartEx(p, False)))
    ' 画像の後ろのグラフも採点する
    Assert.True(Practise(task, "e2-4-3.xlsx", Sub(p) SaveChartEx(p, True)))
  End Sub

  ''' <summary>アクティブセルが A1 の請求書のブック (Excel と同じく selection を書かない)</summary>
  Private Shared Sub SaveInvoiceAtA1(path As String, macroName As String)
    SaveInvoice(path, macroName)
    Using book = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(path, True)
      book.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Selection)().First().Remove()
    End Using
  End Sub

  <Fact>
  Public Sub MacroTaskComparesAnActiveCellLeftAtA1()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier4_2_2))
    Dim task = GetTask(course, "4-2-2")
    SaveInvoiceAtA1(course.GetAnswerFile(task.ProjectRow).FullName, Nothing)
    SaveInvoiceAtA1(Path.Combine(course.Folder.FullName, "e4-2-2.xlsm"), Nothing)

    Assert.True(Practise(task, "e4-2-2.xlsm", Sub(p) SaveInvoiceAtA1(p, "データ消去")))
    Assert.False(Practise(task, "e4-2-2.xlsm", Sub(p) SaveInvoice(p, "データ消去")))
  End Sub

End Class
