/*
 * Reads cells, rows, columns, styles, tables, hyperlinks, conditional formatting and print
 * settings from an open SpreadsheetML workbook, addressed by sheet index and 1-based row and
 * column numbers. Cell and row lookups scan the sheet data through EnumerateRows and
 * EnumerateCells. When r attributes are absent, those two work out row and column numbers by
 * counting on from the previous element. Style lookups start from a cell's s index into cellXfs,
 * then reach fonts, fills, borders and number formats by position. Range text such as sqref is
 * parsed into Area rectangles by ParseRanges, and MatchRanges uses those rectangles to choose
 * conditional formatting.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml;
using S = DocumentFormat.OpenXml.Spreadsheet;
using X14 = DocumentFormat.OpenXml.Office2010.Excel;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// セル、行、列、書式、テーブル、条件付き書式、印刷設定の取得。無いシート (-1) や部品には Nothing を返す。
    /// </summary>
    public partial class SpreadsheetDocument
    {
        /// <summary>
        /// Cache of the shared string items, kept in table order so a cell's value can index
        /// straight into it. It stays null until GetCellText first reads a shared-string cell, and
        /// it is not reloaded after that.
        /// </summary>
        private List<S.SharedStringItem> _sharedStrings;

        /// <summary>セル。無ければ Nothing</summary>
        public S.Cell GetCell(int sheetIndex, int row, int column)
        {
            var ws = GetWorkSheet(sheetIndex);
            if (ws == null) return null;
            // The scan relies on rows appearing in ascending order. It stops at the first row past
            // the target instead of reading the rest of the sheet.
            foreach (var (r, c, cell) in EnumerateCells(ws))
            {
                if (r == row && c == column) return cell;
                if (r > row) break;
            }
            return null;
        }

        /// <summary>行番号 (1 始まり) の行。無ければ Nothing</summary>
        public S.Row GetRow(int sheetIndex, int rowIndex)
        {
            var ws = GetWorkSheet(sheetIndex);
            if (ws == null) return null;
            // Reads every row and returns the first one whose resolved number matches.
            return EnumerateRows(ws).Where(x => x.Item1 == rowIndex).Select(x => x.Item2).FirstOrDefault();
        }

        /// <summary>範囲 (例 "C3:F3") がそのまま一致する結合セル。無ければ Nothing</summary>
        public S.MergeCell GetMergeCell(int sheetIndex, string reference)
        {
            var merges = GetWorkSheet(sheetIndex)?.GetFirstChild<S.MergeCells>();
            if (merges == null) return null;
            // The reference text must match exactly, ignoring case, so "F3:C3" does not find a
            // merge stored as "C3:F3".
            return merges.Elements<S.MergeCell>()
                .FirstOrDefault(m => string.Equals(m.Reference?.Value, reference, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// セルの書式 (cellXfs の要素)。resolve が False なら、セルに書式 (s 属性) が無いとき Nothing。
        /// True なら、セルが無いときは行、列の書式を、それも無いときは既定の書式 (0 番) を返す。
        /// </summary>
        public S.CellFormat GetCellFormat(int sheetIndex, int row, int column, bool resolve)
        {
            var ws = GetWorkSheet(sheetIndex);
            if (ws == null) return null;
            var cell = GetCell(sheetIndex, row, column);
            uint? id = cell?.StyleIndex?.Value;
            // Resolution runs cell s, then row s (only when customFormat is set), then column
            // style, then 0. If the cell exists without s, row and column are skipped and format 0
            // is used.
            if (resolve && id == null)
            {
                if (cell == null)
                {
                    var r = GetRow(sheetIndex, row);
                    // For example, a missing cell in a row with customFormat="1" and s="3"
                    // resolves to id 3. A row with s but no customFormat is ignored here.
                    if (r?.CustomFormat?.Value == true) id = r.StyleIndex?.Value;
                    if (id == null) id = GetColumn(sheetIndex, column)?.Style?.Value;
                }
                if (id == null) id = 0;
            }
            if (id == null) return null;
            // cellXfs is indexed by position, so an id past the end gives null.
            return GetStyleSheet()?.CellFormats?.Elements<S.CellFormat>().ElementAtOrDefault((int)id.Value);
        }

        /// <summary>セルに適用されたセルのスタイル (cellStyles の要素)。無ければ Nothing</summary>
        public S.CellStyle GetCellStyle(int sheetIndex, int row, int column)
        {
            var xf = GetCellFormat(sheetIndex, row, column, true);
            if (xf == null) return null;
            // A missing xfId counts as 0, and the first cellStyle pointing at the same xfId wins.
            uint xfId = xf.FormatId?.Value ?? 0;
            return GetStyleSheet()?.CellStyles?.Elements<S.CellStyle>().FirstOrDefault(s => (s.FormatId?.Value ?? 0) == xfId);
        }

        /// <summary>セルのフォント</summary>
        public S.Font GetCellFont(int sheetIndex, int row, int column)
        {
            return FontOf(GetStyleSheet(), GetCellFormat(sheetIndex, row, column, true));
        }

        /// <summary>列を含む &lt;col&gt;。無ければ Nothing</summary>
        public S.Column GetColumn(int sheetIndex, string columnLetter)
        {
            return GetColumn(sheetIndex, GetColumnNumberFromLetter(columnLetter));
        }

        /// <summary>列番号 (1 始まり) を含む &lt;col&gt;。無ければ Nothing</summary>
        public S.Column GetColumn(int sheetIndex, int columnNumber)
        {
            var ws = GetWorkSheet(sheetIndex);
            if (ws == null) return null;
            // Each col covers the inclusive span Min..Max. A missing Min or Max is read as 0, so a
            // col without Max never matches a positive column number.
            return ws.Elements<S.Columns>().SelectMany(cs => cs.Elements<S.Column>())
                .FirstOrDefault(c => (c.Min?.Value ?? 0) <= columnNumber && columnNumber <= (c.Max?.Value ?? 0));
        }

        /// <summary>列に「自動調整」(bestFit) が付いていれば True</summary>
        public bool IsBestFitColumn(int sheetIndex, string columnLetter)
        {
            return GetColumn(sheetIndex, columnLetter)?.BestFit?.Value == true;
        }

        /// <summary>列幅 (文字数)。&lt;col&gt; が無ければシートの既定の幅</summary>
        internal double GetColumnWidth(int sheetIndex, int columnNumber)
        {
            var column = GetColumn(sheetIndex, columnNumber);
            if (column?.Width != null) return column.Width.Value;
            var format = GetWorkSheet(sheetIndex)?.SheetFormatProperties;
            if (format?.DefaultColumnWidth != null) return format.DefaultColumnWidth.Value;
            // With neither width nor defaultColWidth set, a missing baseColWidth gives 8 + 0.43 =
            // 8.43 characters.
            return (format?.BaseColumnWidth?.Value ?? 8) + 0.43;
        }

        /// <summary>シートのテーブル。無ければ空のリスト</summary>
        public List<S.Table> GetTables(int sheetIndex)
        {
            var part = GetWorkSheetPart(sheetIndex);
            if (part == null) return new List<S.Table>();
            // Table parts whose Table root element is null are skipped.
            return part.TableDefinitionParts.Select(p => p.Table).Where(t => t != null).ToList();
        }

        /// <summary>名前 (Name か DisplayName) のテーブル。無ければ Nothing</summary>
        public S.Table GetTable(int sheetIndex, string tableName)
        {
            // The name comparison is ordinal and case-sensitive.
            return GetTables(sheetIndex).FirstOrDefault(t => t.Name?.Value == tableName || t.DisplayName?.Value == tableName);
        }

        /// <summary>セルを含むハイパーリンク。無ければ Nothing</summary>
        public S.Hyperlink GetCellHyperLink(int sheetIndex, int row, string columnLetter)
        {
            var links = GetWorkSheet(sheetIndex)?.GetFirstChild<S.Hyperlinks>();
            if (links == null) return null;
            int column = GetColumnNumberFromLetter(columnLetter);
            return links.Elements<S.Hyperlink>()
                .FirstOrDefault(h => ParseRanges(h.Reference?.Value).Any(a => a.Contains(row, column, row, column)));
        }

        /// <summary>ハイパーリンクのリンク先 (外部リンクの URL)。無ければ Nothing</summary>
        internal string GetHyperlinkTarget(int sheetIndex, S.Hyperlink link)
        {
            var part = GetWorkSheetPart(sheetIndex);
            if (part == null || link?.Id == null) return null;
            // The external target comes from the relationship named by r:id. A link without an Id,
            // such as one with only a location inside the workbook, returns null.
            return part.HyperlinkRelationships.FirstOrDefault(r => r.Id == link.Id.Value)?.Uri?.OriginalString;
        }

        public S.WorkbookProperties GetWorkbookProperties()
        {
            // Returns null when there is no workbook part or the workbook has no workbookPr
            // element.
            return Document.WorkbookPart?.Workbook?.WorkbookProperties;
        }

        public S.Stylesheet GetStyleSheet()
        {
            // This is the stylesheet passed to FontOf, FillOf, BorderOf and NumberFormatOf to
            // resolve indexes held in cellXfs.
            return Document.WorkbookPart?.WorkbookStylesPart?.Stylesheet;
        }

        /// <summary>dxfs の 0 始まりの位置の書式。無ければ Nothing</summary>
        public S.DifferentialFormat GetDifferentialFormat(int index)
        {
            return GetStyleSheet()?.DifferentialFormats?.Elements<S.DifferentialFormat>().ElementAtOrDefault(index);
        }

        /// <summary>
        /// 範囲の条件付き書式。範囲が一致するものを、無ければ範囲を含むものを返す。無ければ Nothing
        /// </summary>
        public S.ConditionalFormatting GetConditionalFormatting(int sheetIndex, string address)
        {
            // Because MatchRanges returns exact matches ahead of containing ones, the first
            // element follows the order described in the summary.
            return FindConditionalFormattings(sheetIndex, address).FirstOrDefault();
        }

        /// <summary>拡張 (x14) の条件付き書式。探し方は GetConditionalFormatting と同じ</summary>
        public X14.ConditionalFormatting GetX14ConditionalFormatting(int sheetIndex, string address)
        {
            return FindX14ConditionalFormattings(sheetIndex, address).FirstOrDefault();
        }

        internal List<S.ConditionalFormatting> FindConditionalFormattings(int sheetIndex, string address)
        {
            var ws = GetWorkSheet(sheetIndex);
            if (ws == null) return new List<S.ConditionalFormatting>();
            return MatchRanges(ws.Elements<S.ConditionalFormatting>(),
                cf => string.Join(" ", cf.SequenceOfReferences?.Items.Select(i => i.Value) ?? new string[0]), address);
        }

        internal List<X14.ConditionalFormatting> FindX14ConditionalFormattings(int sheetIndex, string address)
        {
            var ws = GetWorkSheet(sheetIndex);
            if (ws == null) return new List<X14.ConditionalFormatting>();
            // Descendants is used because x14 conditional formats sit nested under the worksheet's
            // extension list, not as direct children. Their range comes from the text of the
            // xm:sqref child.
            return MatchRanges(ws.Descendants<X14.ConditionalFormatting>(),
                cf => cf.GetFirstChild<DocumentFormat.OpenXml.Office.Excel.ReferenceSequence>()?.Text, address);
        }

        public S.RowBreaks GetRowBreaks(int sheetIndex)
        {
            // Returns only the first rowBreaks child of the worksheet, or null when the sheet or
            // the element is absent.
            return GetWorkSheet(sheetIndex)?.GetFirstChild<S.RowBreaks>();
        }

        public S.PageSetup GetPageSetup(int sheetIndex)
        {
            return GetWorkSheet(sheetIndex)?.GetFirstChild<S.PageSetup>();
        }

        public S.SheetViews GetSheetViews(int sheetIndex)
        {
            return GetWorkSheet(sheetIndex)?.SheetViews;
        }

        /// <summary>セルの文字列 (共有文字列、インライン文字列、数式の結果の値)。空のセルは ""</summary>
        internal string GetCellText(int sheetIndex, int row, int column)
        {
            var cell = GetCell(sheetIndex, row, column);
            if (cell == null) return "";
            if (cell.DataType?.Value == S.CellValues.SharedString)
            {
                // Loads the shared string table once. A workbook without that part yields an empty
                // list, so every index then falls back to "".
                if (_sharedStrings == null)
                {
                    var table = Document.WorkbookPart?.SharedStringTablePart?.SharedStringTable;
                    _sharedStrings = table == null ? new List<S.SharedStringItem>() : table.Elements<S.SharedStringItem>().ToList();
                }
                int i;
                // A value that is not an integer, or an index outside the table, gives "" instead
                // of throwing.
                if (!int.TryParse(cell.CellValue?.Text, out i) || i < 0 || i >= _sharedStrings.Count) return "";
                return RichText(_sharedStrings[i]);
            }
            if (cell.DataType?.Value == S.CellValues.InlineString) return RichText(cell.InlineString);
            // Other cell types return the stored value text, so a number comes back in its raw
            // stored form and not as the sheet displays it.
            return cell.CellValue?.Text ?? "";
        }

        /// <summary>
        /// セルの数式 ("=" なし)。共有数式は親セルの数式の相対参照をずらして返し、配列数式は "{...}" で囲む。
        /// 数式が無ければ Nothing
        /// </summary>
        internal string GetCellFormulaText(int sheetIndex, int row, int column)
        {
            var cell = GetCell(sheetIndex, row, column);
            var formula = cell?.CellFormula;
            if (formula == null) return null;
            // A shared-formula child carries only si with empty text, so the formula is rebuilt
            // from the master cell, which has the same si and holds the text.
            if (formula.FormulaType?.Value == S.CellFormulaValues.Shared && string.IsNullOrEmpty(formula.Text) && formula.SharedIndex != null)
            {
                uint si = formula.SharedIndex.Value;
                foreach (var (r, c, other) in EnumerateCells(GetWorkSheet(sheetIndex)))
                {
                    var masterFormula = other.CellFormula;
                    if (masterFormula?.FormulaType?.Value == S.CellFormulaValues.Shared && masterFormula.SharedIndex?.Value == si && !string.IsNullOrEmpty(masterFormula.Text))
                    {
                        // The master's relative references move by the distance from master to
                        // child. With master B2 "A1+1" and child B4, dr=2 and dc=0, giving "A3+1".
                        return ShiftReferences(masterFormula.Text, row - r, column - c);
                    }
                }
                return null;
            }
            // Array formulas come back wrapped in braces, e.g. "{SUM(A1:A3*B1:B3)}".
            if (formula.FormulaType?.Value == S.CellFormulaValues.Array) return "{" + formula.Text + "}";
            return formula.Text;
        }

        /// <summary>
        /// Joins the direct t text first, then the text of each r run. Nested elements such as
        /// phonetic runs are not read, because only direct children are visited.
        /// </summary>
        private static string RichText(OpenXmlElement item)
        {
            if (item == null) return "";
            return string.Concat(item.Elements<S.Text>().Select(t => t.Text)
                .Concat(item.Elements<S.Run>().Select(r => r.Text?.Text)));
        }

        private static IEnumerable<(int, S.Row)> EnumerateRows(S.Worksheet ws)
        {
            var data = ws?.GetFirstChild<S.SheetData>();
            if (data == null) yield break;
            int row = 0;
            foreach (var r in data.Elements<S.Row>())
            {
                // A row without r is numbered one after the previous row, so rows r="3" and then
                // unnumbered are read as 3 and 4.
                row = (int?)r.RowIndex?.Value ?? row + 1;
                yield return (row, r);
            }
        }

        private static IEnumerable<(int, int, S.Cell)> EnumerateCells(S.Worksheet ws)
        {
            foreach (var (row, r) in EnumerateRows(ws))
            {
                int column = 0;
                foreach (var cell in r.Elements<S.Cell>())
                {
                    var address = ParseCell(cell.CellReference?.Value);
                    // Columns restart at 0 for each row. A cell whose reference cannot be parsed
                    // takes the previous column plus one.
                    column = address != null ? address.Value.Item2 : column + 1;
                    yield return (row, column, cell);
                }
            }
        }

        /// <summary>
        /// The first three alternatives match double-quoted strings, quoted sheet names and
        /// bracketed structured references, and they are returned unchanged, so references inside
        /// them are never shifted. The others match whole-column ranges (A:C), whole-row ranges
        /// (1:3) and single cells with optional $. Their lookarounds reject text that continues a
        /// name or number, or that is followed by "(" as in LOG10(. Only upper-case column letters
        /// are recognised.
        /// </summary>
        private static readonly Regex ReferencePattern = new Regex(
            @"""(?:[^""]|"""")*""|'(?:[^']|'')*'|\[(?:[^\[\]]|\[[^\]]*\])*\]" +
            @"|(?<![\p{L}\p{N}_.$])(?<c1>\$?[A-Z]{1,3}):(?<c2>\$?[A-Z]{1,3})(?![\p{L}\p{N}_(.])" +
            @"|(?<![\p{L}\p{N}_.$:])(?<r1>\$?\d+):(?<r2>\$?\d+)(?![\p{L}\p{N}_(.:])" +
            @"|(?<![\p{L}\p{N}_.$])(?<cc>\$?)(?<col>[A-Z]{1,3})(?<rr>\$?)(?<row>\d+)(?![\p{L}\p{N}_(.])");

        /// <summary>数式の相対参照を行 dr、列 dc だけずらす (文字列、シート名、構造化参照の中はそのまま)</summary>
        internal static string ShiftReferences(string formula, int dr, int dc)
        {
            // Regex alternation tries the branches left to right at each position, so a string or
            // sheet name is consumed before any reference inside it can match.
            return ReferencePattern.Replace(formula, m =>
            {
                if (m.Groups["col"].Success)
                {
                    // A $ keeps that part fixed. With dr=2 and dc=1, C5 becomes D7, $C5 becomes
                    // $C7, and C$5 becomes D$5.
                    string col = m.Groups["cc"].Value == "" ? GetColumnLetterFromNumber(GetColumnNumberFromLetter(m.Groups["col"].Value) + dc) : "$" + m.Groups["col"].Value;
                    string row = m.Groups["rr"].Value == "" ? (int.Parse(m.Groups["row"].Value) + dr).ToString() : "$" + m.Groups["row"].Value;
                    return col + row;
                }
                if (m.Groups["c1"].Success) return ShiftPart(m.Groups["c1"].Value, dc, true) + ":" + ShiftPart(m.Groups["c2"].Value, dc, true);
                if (m.Groups["r1"].Success) return ShiftPart(m.Groups["r1"].Value, dr, false) + ":" + ShiftPart(m.Groups["r2"].Value, dr, false);
                // This branch returns quoted strings, sheet names and structured references
                // unchanged.
                return m.Value;
            });
        }

        private static string ShiftPart(string part, int delta, bool isColumn)
        {
            // An absolute part keeps its $ and its value. A relative part has its column letters
            // or row number moved by delta.
            if (part.StartsWith("$")) return part;
            return isColumn ? GetColumnLetterFromNumber(GetColumnNumberFromLetter(part) + delta) : (int.Parse(part) + delta).ToString();
        }

        /// <summary>"B3" → (3, 2)。形式が違えば Nothing</summary>
        private static (int, int)? ParseCell(string reference)
        {
            if (string.IsNullOrEmpty(reference)) return null;
            // Accepts an optional $ before the letters and before the digits, lower-case letters,
            // and at most three letters. The result is (row, column).
            var m = Regex.Match(reference, @"^\$?([A-Za-z]{1,3})\$?(\d+)$");
            if (!m.Success) return null;
            return (int.Parse(m.Groups[2].Value), GetColumnNumberFromLetter(m.Groups[1].Value));
        }

        /// <summary>セル範囲 (行 1, 列 1, 行 2, 列 2)</summary>
        internal struct Area
        {
            public int Row1, Column1, Row2, Column2;

            public bool Contains(int row1, int column1, int row2, int column2)
            {
                // All bounds are inclusive, so an area contains itself.
                return Row1 <= row1 && row2 <= Row2 && Column1 <= column1 && column2 <= Column2;
            }
        }

        /// <summary>"A1:B2 C3" を範囲の一覧にする。読めない部分は除く</summary>
        internal static List<Area> ParseRanges(string sqref)
        {
            var areas = new List<Area>();
            if (string.IsNullOrEmpty(sqref)) return areas;
            // Spaces and commas both separate parts. A single cell becomes a one-cell area, and
            // reversed corners are normalised, so "C3:A1" becomes rows 1–3 and columns 1–3.
            foreach (var part in sqref.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var ends = part.Split(':');
                var start = ParseCell(ends[0]);
                var end = ends.Length > 1 ? ParseCell(ends[1]) : start;
                // A part with any unreadable end is dropped, and the remaining parts are kept.
                if (start == null || end == null) continue;
                areas.Add(new Area
                {
                    Row1 = Math.Min(start.Value.Item1, end.Value.Item1), Column1 = Math.Min(start.Value.Item2, end.Value.Item2),
                    Row2 = Math.Max(start.Value.Item1, end.Value.Item1), Column2 = Math.Max(start.Value.Item2, end.Value.Item2),
                });
            }
            return areas;
        }

        /// <summary>範囲が一致する要素。無ければ address のすべてを含む要素</summary>
        private static List<T> MatchRanges<T>(IEnumerable<T> items, Func<T, string> sqref, string address)
        {
            var target = ParseRanges(address);
            // An empty or unreadable address matches nothing.
            if (target.Count == 0) return new List<T>();
            var list = items.ToList();
            // The key is the sorted list of normalised rectangles, so "A1:B2 C3", "C3 B2:A1" and
            // "C3,A1:B2" compare as equal.
            Func<List<Area>, string> key = areas => string.Join(" ", areas.Select(a => a.Row1 + "," + a.Column1 + "," + a.Row2 + "," + a.Column2).OrderBy(s => s));
            var exact = list.Where(i => key(ParseRanges(sqref(i))) == key(target)).ToList();
            if (exact.Count > 0) return exact;
            // As a fallback, each target area must lie wholly inside a single area of the item.
            // For example, address "B2" matches an item covering "A1:C3".
            return list.Where(i =>
            {
                var areas = ParseRanges(sqref(i));
                return target.All(t => areas.Any(a => a.Contains(t.Row1, t.Column1, t.Row2, t.Column2)));
            }).ToList();
        }

        /// <summary>書式の表示形式の文字列。組み込みの表示形式は "#番号"、0 は "General"</summary>
        internal static string NumberFormatOf(S.Stylesheet styles, S.CellFormat xf)
        {
            // A missing numFmtId counts as 0. A custom numFmt with the same id takes precedence
            // over the built-in format.
            uint id = xf?.NumberFormatId?.Value ?? 0;
            var custom = styles?.NumberingFormats?.Elements<S.NumberingFormat>().FirstOrDefault(n => n.NumberFormatId?.Value == id);
            if (custom != null) return custom.FormatCode?.Value ?? "";
            // Built-in ids are returned as "#" plus the number, e.g. "#14". A custom format with
            // no code gives "".
            return id == 0 ? "General" : "#" + id;
        }

        internal static S.Font FontOf(S.Stylesheet styles, S.CellFormat xf)
        {
            if (xf == null) return null;
            // The font is chosen by its position in fonts. A missing fontId means 0, and an id
            // past the end gives null.
            return styles?.Fonts?.Elements<S.Font>().ElementAtOrDefault((int)(xf.FontId?.Value ?? 0));
        }

        internal static S.Fill FillOf(S.Stylesheet styles, S.CellFormat xf)
        {
            if (xf == null) return null;
            // Works the same way as FontOf, using fillId and the fills list.
            return styles?.Fills?.Elements<S.Fill>().ElementAtOrDefault((int)(xf.FillId?.Value ?? 0));
        }

        internal static S.Border BorderOf(S.Stylesheet styles, S.CellFormat xf)
        {
            if (xf == null) return null;
            // Works the same way as FontOf, using borderId and the borders list.
            return styles?.Borders?.Elements<S.Border>().ElementAtOrDefault((int)(xf.BorderId?.Value ?? 0));
        }
    }
}
