/*
 * Tests the cell-comparison helpers of AbstractSpreadsheetVerifier through a Probe subclass that
 * exposes them. Each test writes small one-sheet workbooks (sheet S) to temp files and runs Verify
 * on a work and an answer file; the check lambda then calls the helpers. The expected results set
 * the grading rules: sheet index -1 gives false, shared formulas expand per cell, absent cells
 * match, formulas are normalized, and strings come from shared, inline or cached values. Dispose
 * deletes every book a test created.
 */
using System;
using System.Collections.Generic;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using S = DocumentFormat.OpenXml.Spreadsheet;
using Xunit;

namespace Zalrovan.Mos.Mos2019.Core.Tests
{
    /// <summary>採点が頼るセル比較の規則 (シートなし、共有数式、空のセル、数式の正規化、文字列の読み方)</summary>
    public class SpreadsheetCellRulesTests : IDisposable
    {
        /// <summary>
        /// Each book path is recorded so Dispose can delete it.
        /// </summary>
        private readonly List<string> _files = new List<string>();

        public void Dispose()
        {
            foreach (var f in _files) File.Delete(f);
        }

        /// <summary>保護されたメソッドを呼ぶだけの採点クラス</summary>
        private class Probe : AbstractSpreadsheetVerifier
        {
            /// <summary>
            /// Check becomes the body of VerifyInner for one Run.
            /// </summary>
            public Func<Probe, bool> Check;
            protected override bool VerifyInner() { return Check(this); }
            /// <summary>
            /// Index is 0-based; a name with no sheet gives -1, as the first test asserts.
            /// </summary>
            public int Index(string name) { return WorkDocument.GetSheetIndex(name); }
            public bool Formula(int w, int row, int col, int a, List<string> expected = null) { return IsSameFormulaA1(w, row, col, a, expected); }
            /// <summary>
            /// Calls the overload with no expected list and SheetIndexType.Work; the tests only
            /// show that it passes for an empty cell in empty books.
            /// </summary>
            public bool FormulaOne(int w, int row, int col) { return IsSameFormulaA1(w, row, col, null, SheetIndexType.Work); }
            public bool Text(int w, int a, int row, int col) { return IsSameString(w, a, row, col); }
            public bool Style(int w, int row, int col, int a) { return IsSameCellStyle(w, row, col, a); }
            public bool Rules(int w, string address, int a) { return IsSameConditionalFormatting(w, address, a); }
        }

        /// <summary>シート "S" に cells (参照 → セル) を置いたブックを作る</summary>
        private string Book(params S.Cell[] cells)
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xlsx");
            _files.Add(path);
            using (var doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook))
            {
                var wb = doc.AddWorkbookPart();
                wb.Workbook = new S.Workbook();
                var sst = wb.AddNewPart<SharedStringTablePart>();
                // Every book gets the same table, whose item 0 is "abc" with a phonetic run. A
                // SharedString cell holding 0 therefore reads as "abc", and the tests show the
                // phonetic text is not added to it.
                sst.SharedStringTable = new S.SharedStringTable(new S.SharedStringItem(
                    new S.Text("abc"), new S.PhoneticRun(new S.Text("エービーシー")) { BaseTextStartIndex = 0, EndingBaseIndex = 3 }));
                var ws = wb.AddNewPart<WorksheetPart>();
                var data = new S.SheetData();
                foreach (var cell in cells)
                {
                    // The row number is everything after the first character, so only one-letter
                    // columns work: "C4" gives 4.
                    uint row = uint.Parse(cell.CellReference.Value.Substring(1));
                    var rows = data.Elements<S.Row>().GetEnumerator();
                    S.Row target = null;
                    while (rows.MoveNext()) if (rows.Current.RowIndex.Value == row) target = rows.Current;
                    if (target == null) data.Append(target = new S.Row { RowIndex = row });
                    target.Append(cell);
                }
                ws.Worksheet = new S.Worksheet(data);
                wb.Workbook.AppendChild(new S.Sheets(new S.Sheet { Name = "S", SheetId = 1, Id = wb.GetIdOfPart(ws) }));
            }
            return path;
        }

        private static S.Cell F(string reference, string formula, S.CellFormulaValues type = S.CellFormulaValues.Normal, string refRange = null)
        {
            var f = new S.CellFormula(formula);
            // Non-normal formulas get SharedIndex 0, so all shared cells in one book join group 0;
            // refRange sets the range the master formula covers.
            if (type != S.CellFormulaValues.Normal) { f.FormulaType = type; f.SharedIndex = 0; }
            if (refRange != null) f.Reference = refRange;
            return new S.Cell(f) { CellReference = reference };
        }

        private static S.Cell Str(string reference, S.CellValues type, string value)
        {
            var cell = new S.Cell { CellReference = reference, DataType = type };
            // Inline strings go into an is/t element; any other type stores the value as v, which
            // for SharedString is the index into the table.
            if (type == S.CellValues.InlineString) cell.Append(new S.InlineString(new S.Text(value)));
            else cell.Append(new S.CellValue(value));
            return cell;
        }

        /// <summary>
        /// Verify opens both files and returns what Check gives; the first test shows an exception
        /// inside Check also yields false.
        /// </summary>
        private static bool Run(string work, string answer, Func<Probe, bool> check)
        {
            var probe = new Probe { WorkFile = new FileInfo(work), AnswerFile = new FileInfo(answer), Check = check };
            return probe.Verify();
        }

        [Fact]
        public void MissingSheetIsAnsweredWithFalse()
        {
            string book = Book(Str("A1", S.CellValues.InlineString, "x"));
            Assert.True(Run(book, book, p => p.Index("S") == 0 && p.Index("none") == -1));
            // An index of -1 on either the work or the answer side makes each helper return false
            // instead of throwing.
            Assert.False(Run(book, book, p => p.Text(-1, 0, 1, 1)));
            Assert.False(Run(book, book, p => p.Text(0, -1, 1, 1)));
            Assert.False(Run(book, book, p => p.Formula(-1, 1, 1, 0)));
            Assert.False(Run(book, book, p => p.Style(0, 1, 1, -1)));
            Assert.False(Run(book, book, p => p.Rules(-1, "A1:A3", 0)));
            // 採点クラスの中の例外は × として数える
            Assert.False(Run(book, book, p => p.Text(0, 0, 1, 1) ? throw new NullReferenceException() : true));
        }

        [Fact]
        public void SharedFormulasAreExpandedPerCell()
        {
            // B2 is the master of shared group 0 over B2:C4; B3 and C4 are followers with empty
            // formula text.
            string work = Book(F("B2", "A2*2+$A$2+SUM(A:A)+\"A2\"", S.CellFormulaValues.Shared, "B2:C4"),
                F("B3", "", S.CellFormulaValues.Shared), F("C4", "", S.CellFormulaValues.Shared));
            // Expansion from B2: B3 is one row down, so A2 becomes A3. C4 is one column right and
            // two rows down, so A2 becomes B4 and A:A becomes B:B. $A$2 and the quoted "A2" never
            // move.
            string answer = Book(F("B2", "A2*2+$A$2+SUM(A:A)+\"A2\""), F("B3", "A3*2+$A$2+SUM(A:A)+\"A2\""), F("C4", "B4*2+$A$2+SUM(B:B)+\"A2\""));
            Assert.True(Run(work, answer, p => p.Formula(0, 2, 2, 0) && p.Formula(0, 3, 2, 0) && p.Formula(0, 4, 3, 0)));
            // An explicit expected list replaces the answer cell; the empty answer book has no
            // formula there.
            Assert.True(Run(work, Book(), p => p.Formula(0, 3, 2, 0, new List<string> { "A3*2+$A$2+SUM(A:A)+\"A2\"" })));
            // The master's unexpanded text does not match follower B3.
            Assert.False(Run(work, Book(), p => p.Formula(0, 3, 2, 0, new List<string> { "A2*2+$A$2+SUM(A:A)+\"A2\"" })));
        }

        [Fact]
        public void EmptyCellsOnBothSidesAreTheSame()
        {
            string empty = Book();
            string withFormula = Book(F("A1", "1+1"));
            // Row 5, column 5 is E5, absent in both books. Text, formula and style treat
            // absent-on-both as equal, and so does conditional formatting over A1:A3 with no rules
            // on either side.
            Assert.True(Run(empty, empty, p => p.Text(0, 0, 5, 5) && p.Formula(0, 5, 5, 0) && p.Style(0, 5, 5, 0) && p.Rules(0, "A1:A3", 0)));
            Assert.True(Run(empty, empty, p => p.FormulaOne(0, 1, 1)));
            // A formula on only one side is a mismatch, whichever side it is on.
            Assert.False(Run(withFormula, empty, p => p.Formula(0, 1, 1, 0)));
            Assert.False(Run(empty, withFormula, p => p.Formula(0, 1, 1, 0)));
        }

        [Fact]
        public void FormulasIgnoreSpacesOutsideStringsCaseAndEqualsSignButKeepPrefixes()
        {
            string work = Book(F("A1", "SUM( A2 , A3 )"), F("A2", "_xlfn.CONCAT(B1,\" \")"), F("A3", "SUM(B1:B2*C1:C2)", S.CellFormulaValues.Array, "A3"));
            string other = Book();
            // Spaces outside quotes, letter case and a leading equals sign are ignored: "SUM( A2 ,
            // A3 )" matches "=sum(a2,a3)".
            Assert.True(Run(work, other, p => p.Formula(0, 1, 1, 0, new List<string> { "=sum(a2,a3)" })));
            Assert.True(Run(work, other, p => p.Formula(0, 2, 1, 0, new List<string> { "_xlfn.CONCAT( B1 ,\" \")" })));
            // 文字列の中の空白は残す
            Assert.False(Run(work, other, p => p.Formula(0, 2, 1, 0, new List<string> { "_xlfn.CONCAT(B1,\"\")" })));
            // This expected text lacks both the _xlfn. prefix and the space inside the quotes.
            Assert.False(Run(work, other, p => p.Formula(0, 2, 1, 0, new List<string> { "CONCAT(B1,\"\")" })));
            // An array formula compares with braces around it, so the bare text fails.
            Assert.True(Run(work, other, p => p.Formula(0, 3, 1, 0, new List<string> { "{SUM(B1:B2*C1:C2)}" })));
            Assert.False(Run(work, other, p => p.Formula(0, 3, 1, 0, new List<string> { "SUM(B1:B2*C1:C2)" })));
        }

        [Fact]
        public void StringsCompareStoredTextFromSharedInlineAndCachedValues()
        {
            // B1 holds formula C1 with the cached string result "abc", and Text compares that
            // cached value.
            var cached = F("B1", "C1");
            cached.DataType = S.CellValues.String;
            cached.Append(new S.CellValue("abc"));
            string work = Book(Str("A1", S.CellValues.SharedString, "0"), cached, Str("C1", S.CellValues.InlineString, "abd"));
            string answer = Book(Str("A1", S.CellValues.InlineString, "abc"), Str("B1", S.CellValues.SharedString, "0"), Str("C1", S.CellValues.SharedString, "0"));
            // A1 pairs shared item 0 with inline "abc", and B1 pairs a cached "abc" with shared
            // item 0; both match. C1 pairs inline "abd" with "abc", so it fails.
            Assert.True(Run(work, answer, p => p.Text(0, 0, 1, 1) && p.Text(0, 0, 1, 2)));
            Assert.False(Run(work, answer, p => p.Text(0, 0, 1, 3)));
        }
    }
}
