/*
 * Tests the helpers that compare charts, pivot tables, data validation and sheet protection,
 * through a Probe exposing the work and answer documents and the protected comparers. Book writes
 * a workbook with worksheet S first. A setup action adds a chart sheet, a pivot table or a
 * validation before the package closes, then Verify opens work and answer and runs the check. The
 * results fix which differences count: bar direction and data field do, pivot stamps and
 * protection hashes do not. An object missing on one side fails, while missing on both passes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Xunit;
using A = DocumentFormat.OpenXml.Drawing;
using C = DocumentFormat.OpenXml.Drawing.Charts;
using S = DocumentFormat.OpenXml.Spreadsheet;
using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;

namespace Zalrovan.Mos.Mos2019.Core.Tests
{
    /// <summary>グラフ、ピボットテーブル、入力規則、シートの保護の比較の規則</summary>
    public class SpreadsheetObjectRulesTests : IDisposable
    {
        private readonly List<string> _files = new List<string>();

        public void Dispose()
        {
            foreach (var f in _files) File.Delete(f);
        }

        /// <summary>保護されたメソッドを呼ぶだけの採点クラス</summary>
        private class Probe : AbstractSpreadsheetVerifier
        {
            public Func<Probe, bool> Check;
            protected override bool VerifyInner() { return Check(this); }
            public SpreadsheetDocument Work { get { return WorkDocument; } }
            public SpreadsheetDocument Answer { get { return AnswerDocument; } }
            public bool Bar(C.BarChart w, C.BarChart a) { return IsSameBarChart(w, a); }
            public bool Part(PivotTablePart w, PivotTablePart a) { return IsSamePivotTablePart(w, a); }
            public bool DataFields(S.PivotTableDefinition w, S.PivotTableDefinition a) { return IsSamePivotTableDefinition_DataFields(w, a); }
            public bool CacheSelf(S.PivotCacheDefinition w, S.PivotCacheDefinition a) { return IsSamePivotCacheDefinitionOnlySelfAttribute(w, a); }
            public bool Validation(string sheet, string address) { return IsSameDataValidation(sheet, address); }
            public bool Protection(S.SheetProtection w, S.SheetProtection a) { return IsSameSheetProtection(w, a); }
        }

        private bool Run(string work, string answer, Func<Probe, bool> check)
        {
            return new Probe { WorkFile = new FileInfo(work), AnswerFile = new FileInfo(answer), Check = check }.Verify();
        }

        /// <summary>ワークシート "S" を置き、setup で飾ったブックを作る</summary>
        private string Book(Action<WorkbookPart, WorksheetPart> setup)
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xlsx");
            _files.Add(path);
            using (var doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook))
            {
                var wb = doc.AddWorkbookPart();
                // Sheets starts empty here, so ChartSheet can append G after S.
                wb.Workbook = new S.Workbook(new S.Sheets());
                var ws = wb.AddNewPart<WorksheetPart>();
                ws.Worksheet = new S.Worksheet(new S.SheetData());
                wb.Workbook.Sheets.Append(new S.Sheet { Name = "S", SheetId = 1, Id = wb.GetIdOfPart(ws) });
                // setup runs while the package is still open, so the parts it adds are saved with
                // the book.
                setup(wb, ws);
            }
            return path;
        }

        /// <summary>棒グラフ 1 つのグラフシート "G" (ワークシートの後ろ)</summary>
        private static void ChartSheet(WorkbookPart wb, C.BarDirectionValues direction)
        {
            var sheet = wb.AddNewPart<ChartsheetPart>();
            var drawings = sheet.AddNewPart<DrawingsPart>();
            var chart = drawings.AddNewPart<ChartPart>();
            // The chart sits in a chart part under a drawings part under the chart sheet; the
            // graphic frame points to it by relationship id.
            chart.ChartSpace = new C.ChartSpace(new C.Chart(new C.PlotArea(new C.BarChart(
                new C.BarDirection { Val = direction }, new C.BarGrouping { Val = C.BarGroupingValues.Clustered },
                new C.BarChartSeries(new C.Index { Val = 0 }, new C.Order { Val = 0 },
                    new C.Values(new C.NumberReference(new C.Formula("S!$A$1:$A$3"))))))));
            drawings.WorksheetDrawing = new Xdr.WorksheetDrawing(new Xdr.AbsoluteAnchor(new Xdr.GraphicFrame(
                new A.Graphic(new A.GraphicData(new C.ChartReference { Id = drawings.GetIdOfPart(chart) })))));
            sheet.Chartsheet = new S.Chartsheet(new S.Drawing { Id = sheet.GetIdOfPart(drawings) });
            // Appended after S, so G is the second entry in Sheets.
            wb.Workbook.Sheets.Append(new S.Sheet { Name = "G", SheetId = 2, Id = wb.GetIdOfPart(sheet) });
        }

        /// <summary>ピボットテーブル 1 つ。stamp は保存ごとに変わる値、dataField は値フィールドの元フィールド</summary>
        private static void Pivot(WorksheetPart ws, string stamp, uint dataField)
        {
            var table = ws.AddNewPart<PivotTablePart>();
            table.PivotTableDefinition = new S.PivotTableDefinition(
                new S.Location { Reference = "A3:B5", FirstHeaderRow = 1, FirstDataRow = 1, FirstDataColumn = 1 },
                new S.PivotFields(new S.PivotField { Axis = S.PivotTableAxisValues.AxisRow, ShowAll = false }, new S.PivotField { DataField = true }),
                new S.DataFields(new S.DataField { Name = "合計", Field = dataField }) { Count = 1 })
            { Name = "ピボット" + stamp, CacheId = uint.Parse(stamp), UpdatedVersion = byte.Parse(stamp), DataCaption = "値" };
            var cache = table.AddNewPart<PivotTableCacheDefinitionPart>();
            cache.PivotCacheDefinition = new S.PivotCacheDefinition(
                new S.CacheSource(new S.WorksheetSource { Reference = "A1:B9", Sheet = "S" }) { Type = S.SourceValues.Worksheet },
                new S.CacheFields(new S.CacheField { Name = "店" }, new S.CacheField { Name = "数" }) { Count = 2 })
            { RefreshedBy = "user" + stamp, RefreshedDate = double.Parse(stamp), CreatedVersion = byte.Parse(stamp), RefreshOnLoad = true };
        }

        private static void Validation(WorksheetPart ws, string error)
        {
            // F4:F33 allows whole numbers between 1 and 9; only the error text varies between
            // books.
            ws.Worksheet.Append(new S.DataValidations(new S.DataValidation(new S.Formula1("1"), new S.Formula2("9"))
            {
                Type = S.DataValidationValues.Whole, Operator = S.DataValidationOperatorValues.Between, Error = error,
                SequenceOfReferences = new ListValue<StringValue> { InnerText = "F4:F33" },
            }));
        }

        [Fact]
        public void ChartOnChartSheetIsFoundThroughItsIndex()
        {
            string answer = Book((wb, ws) => ChartSheet(wb, C.BarDirectionValues.Column));
            string same = Book((wb, ws) => ChartSheet(wb, C.BarDirectionValues.Column));
            string turned = Book((wb, ws) => ChartSheet(wb, C.BarDirectionValues.Bar));
            string none = Book((wb, ws) => { });
            Func<Probe, bool> check = p => p.Bar(p.Work.GetBarCharts(p.Work.GetSheetIndex("G")).FirstOrDefault(),
                p.Answer.GetBarCharts(p.Answer.GetSheetIndex("G")).FirstOrDefault());

            Assert.True(Run(same, answer, check));
            // Column versus bar direction is a difference.
            Assert.False(Run(turned, answer, check));
            // With no sheet G in the work book, the check gives false.
            Assert.False(Run(none, answer, check));
        }

        [Fact]
        public void PivotComparisonIgnoresStampsButSeesDataField()
        {
            string answer = Book((wb, ws) => Pivot(ws, "1", 1));
            string saved = Book((wb, ws) => Pivot(ws, "2", 1));
            string changed = Book((wb, ws) => Pivot(ws, "2", 0));
            Func<Probe, bool> whole = p => p.Part(p.Work.GetPivotTableParts(0).FirstOrDefault(), p.Answer.GetPivotTableParts(0).FirstOrDefault())
                && p.CacheSelf(p.Work.GetPivotCacheDefinition(0, 0), p.Answer.GetPivotCacheDefinition(0, 0));
            Func<Probe, bool> dataFields = p => p.DataFields(p.Work.GetPivotTableDefinition(0, 0), p.Answer.GetPivotTableDefinition(0, 0));

            // Stamps 2 and 1 compare equal in both the table part and the cache definition, so the
            // stamped names, ids, versions, refresh user and date are not compared.
            Assert.True(Run(saved, answer, whole));
            // Changing the data field from 1 to 0 is caught by the whole comparison and by the
            // data-field comparison alone.
            Assert.False(Run(changed, answer, whole));
            Assert.False(Run(changed, answer, dataFields));
            // A null work part on one side gives false.
            Assert.False(Run(saved, answer, p => p.Part(null, p.Answer.GetPivotTableParts(0).First())));
            Assert.False(Run(saved, answer, p => p.DataFields(p.Work.GetPivotTableDefinition(-1, 0), p.Answer.GetPivotTableDefinition(0, 0))));
        }

        [Fact]
        public void DataValidationBothMissingOneMissingAndLineBreaks()
        {
            string empty = Book((wb, ws) => { });
            // The answer's message carries _x000a_, the escaped line feed; the work message
            // without it still matches.
            string answer = Book((wb, ws) => Validation(ws, "1 から 9_x000a_まで"));
            string work = Book((wb, ws) => Validation(ws, "1 から 9まで"));
            Func<Probe, bool> check = p => p.Validation("S", "F4:F33");

            // No validation in either book counts as the same; a validation in only one book does
            // not.
            Assert.True(Run(empty, empty, check));
            Assert.False(Run(empty, answer, check));
            Assert.True(Run(work, answer, check));
            // A sheet name that does not exist gives false.
            Assert.False(Run(work, answer, p => p.Validation("無い", "F4:F33")));
        }

        [Fact]
        public void SheetProtectionIgnoresHashAndReadsDefaults()
        {
            // The answer has no formatCells attribute, yet resaved, with formatCells true and
            // other hash and salt values, matches it; locked, with formatCells false, does not.
            var answer = new S.SheetProtection { Sheet = true, HashValue = "AAAA", SaltValue = "BBBB", SpinCount = 100000, AlgorithmName = "SHA-512" };
            var resaved = new S.SheetProtection { Sheet = true, FormatCells = true, HashValue = "CCCC", SaltValue = "DDDD", SpinCount = 100000, AlgorithmName = "SHA-512" };
            var locked = new S.SheetProtection { Sheet = true, FormatCells = false, HashValue = "CCCC" };
            var open = new S.SheetProtection { Sheet = true };
            string book = Book((wb, ws) => { });

            Assert.True(Run(book, book, p => p.Protection(resaved, answer)));
            Assert.False(Run(book, book, p => p.Protection(locked, answer)));
            // open lacks hash, salt, spin count and algorithm and fails, although differing hash
            // and salt values alone are ignored.
            Assert.False(Run(book, book, p => p.Protection(open, answer)));
            // Protection on one side only is false; null on both sides is true.
            Assert.False(Run(book, book, p => p.Protection(null, answer)));
            Assert.True(Run(book, book, p => p.Protection(null, null)));
        }
    }
}
