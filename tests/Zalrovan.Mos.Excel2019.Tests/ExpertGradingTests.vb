Imports System.IO
Imports OfficeOpenXml

''' <summary>
''' Expert コースの課題を、プログラムと同じく練習 (PracticeTestContent) で始めて採点する。
''' </summary>
Public Class ExpertGradingTests

  <Fact>
  Public Sub FormulaTaskAcceptsAListedFormOtherThanTheAnswers()
    ' The answer book stores D4 as a SWITCH whose pairs run 一般, 会員, 学生. The _xlfn. prefix is how a
    ' saved file stores functions added after the original spreadsheet format, so this text
    ' matches what a saved book holds.
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier3_3_2))
    Dim task = GetTask(course, "3-3-2")
    SaveBook(course.GetAnswerFile(task.ProjectRow).FullName, "料金計算", Sub(s) s.Cell("D4").FormulaA1 = "_xlfn.SWITCH(C4,""一般"",1,""会員"",2,""学生"",3)")
    ' The starting book gives the formula an input in C4. Only the answer book holds a formula.
    SaveBook(Path.Combine(course.Folder.FullName, "e3-3-2.xlsx"), "料金計算", Sub(s) s.Cell("C4").Value = "一般")

    ' The learner's SWITCH lists the same pairs in reverse order, so its text differs from the
    ' answer's, yet it is expected to pass. The IF formula on the next line gives other results
    ' and must fail.
    Assert.True(Practise(task, "e3-3-2.xlsx", Sub(p) SaveBook(p, "料金計算", Sub(s) s.Cell("D4").FormulaA1 = "_xlfn.SWITCH(C4,""学生"",3,""会員"",2,""一般"",1)")))
    Assert.False(Practise(task, "e3-3-2.xlsx", Sub(p) SaveBook(p, "料金計算", Sub(s) s.Cell("D4").FormulaA1 = "IF(C4=""一般"",1,2)")))
  End Sub

  ''' <summary>請求書シートのブック。macroName があれば VBA の標準モジュールにそのマクロを書く (.xlsm)</summary>
  Private Shared Sub SaveInvoice(path As String, macroName As String)
    Using package As New ExcelPackage()
      Dim sheet = package.Workbook.Worksheets.Add("請求書")
      sheet.Cells("A4").Value = "御中"
      ' SaveInvoiceAtA1 relies on this save producing a selection element, because its First()
      ' throws on an empty sequence.
      sheet.View.ActiveCell = "B5"
      If macroName IsNot Nothing Then
        ' Without a macro name the book gets no VBA project at all, which is how the answer and
        ' starting books are built here.
        package.Workbook.CreateVBAProject()
        ' The macro body is fixed (clear A9:E13), so callers vary only the Sub name. For example,
        ' データ消去 yields Sub データ消去(), the body line and End Sub, joined by CRLF.
        package.Workbook.VbaProject.Modules.AddModule("Module1").Code = "Sub " & macroName & "()" & vbCrLf & "    Range(""A9:E13"").ClearContents" & vbCrLf & "End Sub" & vbCrLf
      End If
      package.SaveAs(New FileInfo(path))
    End Using
  End Sub

  ''' <summary>アクティブセルが A1 の請求書のブック (Excel と同じく selection を書かない)</summary>
  Private Shared Sub SaveInvoiceAtA1(path As String, macroName As String)
    SaveInvoice(path, macroName)
    ' The book is opened for editing with the Open XML SDK, and the removal is written back when
    ' the document is disposed at End Using.
    Using book = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(path, True)
      ' Only the first selection of the first worksheet is removed. The sheet is left with no
      ' selection element, as in a book Excel saves with A1 active.
      book.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Selection)().First().Remove()
    End Using
  End Sub

  <Fact>
  Public Sub MacroTaskReadsTheMacroNamesOfTheSavedXlsmThroughExcel()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier4_2_2))
    Dim task = GetTask(course, "4-2-2")
    ' Neither the answer nor the starting book has a macro. The macro appears only in what the
    ' learner saves.
    SaveInvoice(course.GetAnswerFile(task.ProjectRow).FullName, Nothing)
    SaveInvoice(Path.Combine(course.Folder.FullName, "e4-2-2.xlsm"), Nothing)

    ' A learner book with the macro named データ消去 passes, and that name must then appear among the
    ' macro names on the manager's last status. The same book with the macro named 消去 fails.
    Assert.True(Practise(task, "e4-2-2.xlsm", Sub(p) SaveInvoice(p, "データ消去")))
    Assert.Contains("データ消去", Excel16Manager.Instance.LastStatus.WorkBookMacroNames)
    Assert.False(Practise(task, "e4-2-2.xlsm", Sub(p) SaveInvoice(p, "消去")))

    ' アクティブセルが A1 のままなら、解答と受験者のどちらにも selection が無い
    SaveInvoiceAtA1(course.GetAnswerFile(task.ProjectRow).FullName, Nothing)
    ' The answer has been rebuilt with no selection. A learner book at A1 now passes, while one
    ' with the B5 selection fails despite the same macro, so the selection takes part in grading.
    Assert.True(Practise(task, "e4-2-2.xlsm", Sub(p) SaveInvoiceAtA1(p, "データ消去")))
    Assert.False(Practise(task, "e4-2-2.xlsm", Sub(p) SaveInvoice(p, "データ消去")))
  End Sub

  ''' <summary>アンケートデータシートの F1:J1048576 に 1 から 5 の整数の入力規則を置いたブック。errorMessage が Nothing ならエラーメッセージを書かない</summary>
  Private Shared Sub SaveValidation(path As String, errorMessage As String)
    Using package As New ExcelPackage()
      ' 1048576 is the last row of an .xlsx sheet, so the rule covers the whole of columns F to J.
      Dim rule = package.Workbook.Worksheets.Add("アンケートデータ").DataValidations.AddIntegerValidation("F1:J1048576")
      rule.Operator = DataValidation.ExcelDataValidationOperator.between
      rule.Formula.Value = 1
      rule.Formula2.Value = 5
      ' When errorMessage is Nothing, Error is never assigned, so the only difference between the
      ' two kinds of book is the error text.
      If errorMessage IsNot Nothing Then rule.Error = errorMessage
      package.SaveAs(New FileInfo(path))
    End Using
  End Sub

  <Fact>
  Public Sub DataValidationTaskComparesAMissingErrorMessageAsAnEmptyOne()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier2_3_3))
    Dim task = GetTask(course, "2-3-3")
    ' Both the answer and the starting book have no error message.
    SaveValidation(course.GetAnswerFile(task.ProjectRow).FullName, Nothing)
    SaveValidation(Path.Combine(course.Folder.FullName, "e2-3-3.xlsx"), Nothing)

    ' A learner rule with no message matches the answer, and one with any message text fails; the
    ' test name reads this as a missing message compared as an empty one.
    Assert.True(Practise(task, "e2-3-3.xlsx", Sub(p) SaveValidation(p, Nothing)))
    Assert.False(Practise(task, "e2-3-3.xlsx", Sub(p) SaveValidation(p, "1 から 5 を入力")))
  End Sub

  ''' <summary>9月公演チケット集計 のシート (5 行目と B 列をグループ化) のブック。level は列のグループの深さ、before があればその名前のシートを前に置く</summary>
  Private Shared Sub SaveTicketBook(path As String, level As Integer, before As String)
    Using package As New ExcelPackage()
      ' The optional extra sheet is added first, so the target sheet is no longer the first in the
      ' book.
      If before IsNot Nothing Then package.Workbook.Worksheets.Add(before)
      Dim sheet = package.Workbook.Worksheets.Add("9月公演チケット集計")
      ' Row 5 is always grouped one level deep; only the depth of column B varies.
      sheet.Row(5).OutlineLevel = 1
      sheet.Column(2).OutlineLevel = level
      package.SaveAs(New FileInfo(path))
    End Using
    ' 行のグループの深さ (EPPlus は書かない) を Excel と同じくシートの書式に書く
    Using document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(path, True)
      ' Every worksheet part is updated, including the extra sheet when one was added.
      ' GetFirstChild expects EPPlus to have written a sheetFormatPr element.
      For Each part In document.WorkbookPart.WorksheetParts
        part.Worksheet.GetFirstChild(Of DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties)().OutlineLevelRow = 1
      Next
    End Using
  End Sub

  <Fact>
  Public Sub SubtotalTaskComparesTheSheetOfTheSameNameAndTheColumnOutlineLevel()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier5_3_1))
    Dim task = GetTask(course, "5-3-1")
    ' The answer groups column B one level deep, and the starting book leaves it ungrouped at
    ' level 0. A learner book with an extra sheet placed first still passes at level 1, and level
    ' 2 fails.
    SaveTicketBook(course.GetAnswerFile(task.ProjectRow).FullName, 1, Nothing)
    SaveTicketBook(Path.Combine(course.Folder.FullName, "e5-3-1.xlsx"), 0, Nothing)

    ' シートの順序が解答と違っても、同じ名前の解答のシートと比べる
    Assert.True(Practise(task, "e5-3-1.xlsx", Sub(p) SaveTicketBook(p, 1, "メモ")))
    ' 同じ列でもグループの深さが違えば ×
    Assert.False(Practise(task, "e5-3-1.xlsx", Sub(p) SaveTicketBook(p, 2, Nothing)))
  End Sub

  ''' <summary>sheetName のシートに、名前 _xlchart.v1.0 (range を参照) のデータのグラフ (chartEx) を置いたブック。データには Excel と同じく値のキャッシュがある。withPicture なら描画の最初の部品を画像にする</summary>
  Private Shared Sub SaveChartEx(path As String, sheetName As String, range As String, Optional withPicture As Boolean = False)
    ' The defined name _xlchart.v1.0 points at the given range, and the chart data refers to that
    ' name, not to the range itself.
    SaveBook(path, sheetName, Sub(s) s.Workbook.NamedRanges.Add("_xlchart.v1.0", s.Range(range)))
    Using document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(path, True)
      ' The drawing part, and through it the chart part, hang off the first worksheet part.
      Dim drawings = document.WorkbookPart.WorksheetParts.First().AddNewPart(Of DocumentFormat.OpenXml.Packaging.DrawingsPart)()
      ' グラフの位置は C9 から
      drawings.WorksheetDrawing = New DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing(New DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor(
        New DocumentFormat.OpenXml.Drawing.Spreadsheet.FromMarker(New DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnId("2"), New DocumentFormat.OpenXml.Drawing.Spreadsheet.ColumnOffset("0"), New DocumentFormat.OpenXml.Drawing.Spreadsheet.RowId("8"), New DocumentFormat.OpenXml.Drawing.Spreadsheet.RowOffset("0"))))
      ' The image part is added to the drawing before the chart part, so with withPicture the
      ' chart is not the drawing's first related part.
      If withPicture Then drawings.AddImagePart(DocumentFormat.OpenXml.Packaging.ImagePartType.Png).FeedData(New MemoryStream(New Byte() {137, 80, 78, 71}))
      ' The chartEx XML is written raw. Its cached point is 60 in every book built here, so only
      ' the range behind the name tells the books apart.
      Using writer As New StreamWriter(drawings.AddNewPart(Of DocumentFormat.OpenXml.Packaging.ExtendedChartPart)().GetStream())
        writer.Write("<cx:chartSpace xmlns:cx=""http://schemas.microsoft.com/office/drawing/2014/chartex"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><cx:chartData><cx:data id=""0""><cx:numDim type=""val""><cx:f>_xlchart.v1.0</cx:f><cx:lvl ptCount=""1""><cx:pt idx=""0"">60</cx:pt></cx:lvl></cx:numDim></cx:data></cx:chartData>" &
          "<cx:chart><cx:title><cx:tx><cx:rich><a:p><a:r><a:t>得点</a:t></a:r></a:p></cx:rich></cx:tx></cx:title><cx:plotArea><cx:plotAreaRegion><cx:series layoutId=""clusteredColumn""><cx:dataId val=""0""/></cx:series></cx:plotAreaRegion></cx:plotArea></cx:chart></cx:chartSpace>")
      End Using
    End Using
  End Sub

  <Theory>
  <InlineData(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier2_4_3), "個人成績")>
  <InlineData(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier1_5_2), "移動店舗売上")>
  <InlineData(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier4_5_3), "アンケート")>
  <InlineData(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier5_6_2), "筆記試験")>
  <InlineData(GetType(Global.Zalrovan.Mos.Excel2019.Verifier5_4_4), "返品理由")>
  Public Sub ChartExTaskLooksUpTheDataNameWithoutTheCachedValuesAndBehindAPicture(verifierType As Type, sheetName As String)
    Dim course = MakeCourse(verifierType)
    ' Verifier is 8 characters, so Verifier2_4_3 gives 2_4_3 and then the task name 2-4-3. The
    ' same holds for each InlineData type.
    Dim task = GetTask(course, verifierType.Name.Substring(8).Replace("_"c, "-"c))
    SaveChartEx(course.GetAnswerFile(task.ProjectRow).FullName, sheetName, "A1:A3")
    ' The starting book has no chart, only the value 60 in A1.
    SaveBook(Path.Combine(course.Folder.FullName, "e" & task.Name & ".xlsx"), sheetName, Sub(s) s.Cell("A1").Value = 60)

    ' A book with the answer's range passes. A1:A4 fails although its cached value is still 60, so
    ' grading follows the name's reference, not the cache. The picture case passes, so the chart
    ' is still graded when an image part comes first.
    Assert.True(Practise(task, "e" & task.Name & ".xlsx", Sub(p) SaveChartEx(p, sheetName, "A1:A3")))
    Assert.False(Practise(task, "e" & task.Name & ".xlsx", Sub(p) SaveChartEx(p, sheetName, "A1:A4")))
    ' 画像の後ろのグラフも採点する
    Assert.True(Practise(task, "e" & task.Name & ".xlsx", Sub(p) SaveChartEx(p, sheetName, "A1:A3", True)))
  End Sub

  ''' <summary>E4:E18 に、行番号を {0} に入れた数式を書く</summary>
  Private Shared Sub FillPassFail(sheet As ClosedXML.Excel.IXLWorksheet, formula As String)
    ' Column 5 is E. String.Format fills each {0} with the row, so row 4 gives
    ' IF(AND(B4>=240,OR(C4="A",D4="A")),"合格","不合格").
    For row = 4 To 18
      sheet.Cell(row, 5).FormulaA1 = String.Format(formula, row)
    Next
  End Sub

  <Fact>
  Public Sub PassFailTaskAcceptsTheListedFormulaOnEveryRow()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Ex.Verifier5_6_4))
    Dim task = GetTask(course, "5-6-4")
    ' 解答は OR の条件の順序が違う、同じ意味の数式
    SaveBook(course.GetAnswerFile(task.ProjectRow).FullName, "合否判定", Sub(s) FillPassFail(s, "IF(AND(B{0}>=240,OR(D{0}=""A"",C{0}=""A"")),""合格"",""不合格"")"))
    ' The starting book holds only input data: B4 = 250.
    SaveBook(Path.Combine(course.Folder.FullName, "e5-6-4.xlsx"), "合否判定", Sub(s) s.Cell("B4").Value = 250)

    ' The learner's formula is exactly the pattern in Verifier5_6_4's ExpectedPatternList, so it
    ' passes although its text differs from the answer's on every row. The plain IF without AND
    ' and OR fails.
    Assert.True(Practise(task, "e5-6-4.xlsx", Sub(p) SaveBook(p, "合否判定", Sub(s) FillPassFail(s, "IF(AND(B{0}>=240,OR(C{0}=""A"",D{0}=""A"")),""合格"",""不合格"")"))))
    Assert.False(Practise(task, "e5-6-4.xlsx", Sub(p) SaveBook(p, "合否判定", Sub(s) FillPassFail(s, "IF(B{0}>=240,""合格"",""不合格"")"))))
  End Sub

End Class
