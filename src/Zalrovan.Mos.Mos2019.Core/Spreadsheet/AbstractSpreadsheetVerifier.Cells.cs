/*
 * Compares a sheet area of the examinee's workbook (WorkDocument) with the answer workbook
 * (AnswerDocument) for grading. Checks addressed by sheet index call HasSheets first, directly or
 * through another overload. Each check then reduces both sides to a normalized value and compares
 * the two: a formula without spaces, a string of alignment values with defaults filled in, or a
 * canonical element key. Overloads taking a column letter convert it with
 * GetColumnNumberFromLetter, and those taking one sheet index find the answer side with
 * GetAnswerSheetIndex. SameKey, Key and ElementKey turn fonts, fills, borders, colors and other
 * Open XML elements into comparable strings.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using DocumentFormat.OpenXml;
using S = DocumentFormat.OpenXml.Spreadsheet;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// セル、書式、テーブル、条件付き書式、印刷設定の比較。シートが無い (-1) ときは False。
    /// インデックスを 2 つ受け取るものはそれぞれのブックに使い、1 つだけのものは GetAnswerSheetIndex で解答側を決める。
    /// </summary>
    public abstract partial class AbstractSpreadsheetVerifier
    {
        /// <summary>
        /// Both lookups must succeed. A sheet missing on either side makes every caller return
        /// false without comparing anything.
        /// </summary>
        private bool HasSheets(int workSheetIndex, int answerSheetIndex)
        {
            return WorkDocument.GetWorkSheet(workSheetIndex) != null && AnswerDocument.GetWorkSheet(answerSheetIndex) != null;
        }

        #region 数式と値

        /// <summary>
        /// 数式が同じなら True。expectedFormulas のどれか、または解答の数式と一致すれば正解。
        /// "=" を除き、文字列 ("…") の外の空白を除き、大文字小文字を区別せずに比べる。両方とも数式が無ければ True
        /// </summary>
        protected bool IsSameFormulaA1(int workSheetIndex, int row, int column, int answerSheetIndex, List<string> expectedFormulas = null)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            string work = WorkDocument.GetCellFormulaText(workSheetIndex, row, column);
            string answer = AnswerDocument.GetCellFormulaText(answerSheetIndex, row, column);
            // An accepted alternative is tried only when the work cell has a formula. If none of
            // them matches, the answer's formula still decides.
            if (work != null && expectedFormulas != null && expectedFormulas.Any(e => NormalizeFormula(e) == NormalizeFormula(work))) return true;
            // Two cells without formulas both normalize to an empty string and so compare equal.
            return NormalizeFormula(work) == NormalizeFormula(answer);
        }

        /// <summary>列を文字 ("E") で指定する IsSameFormulaA1</summary>
        protected bool IsSameFormulaA1(int workSheetIndex, int row, string columnLetter, int answerSheetIndex, List<string> expectedFormulas = null)
        {
            return IsSameFormulaA1(workSheetIndex, row, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex, expectedFormulas);
        }

        /// <summary>インデックスを 1 つだけ受け取る IsSameFormulaA1</summary>
        protected bool IsSameFormulaA1(int sheetIndex, int row, int column, List<string> expectedFormulas, SheetIndexType indexType = SheetIndexType.Work)
        {
            // Passing a List as the fourth argument selects this overload rather than the
            // two-index one.
            return IsSameFormulaA1(sheetIndex, row, column, GetAnswerSheetIndex(sheetIndex), expectedFormulas);
        }

        /// <summary>
        /// Whitespace is removed only outside double-quoted literals, then everything is
        /// upper-cased, literals included. The leading "=", or the "=" after the "{" of an array
        /// formula, is dropped. For example, =sum( A1 , B1 ) becomes SUM(A1,B1), and
        /// {=SUM(A1:A3*B1:B3)} becomes {SUM(A1:A3*B1:B3)}.
        /// </summary>
        private static string NormalizeFormula(string formula)
        {
            if (formula == null) return "";
            bool quoted = false;
            string text = new string(formula.Where(c =>
            {
                // The captured flag flips at each quote. A doubled quote inside a literal flips it
                // twice, so the literal state is unchanged afterwards.
                if (c == '"') quoted = !quoted;
                return quoted || (c != ' ' && c != '\t' && c != '\r' && c != '\n');
            }).ToArray()).ToUpperInvariant();
            if (text.StartsWith("{=")) return "{" + text.Substring(2);
            return text.StartsWith("=") ? text.Substring(1) : text;
        }

        /// <summary>セルの文字列 (共有文字列、インライン文字列、数式の結果) が同じなら True。両方空なら True</summary>
        protected bool IsSameString(int workSheetIndex, int answerSheetIndex, int row, int column, SheetIndexType indexType = SheetIndexType.Separate)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            // The texts are compared exactly, so case and spaces count.
            return WorkDocument.GetCellText(workSheetIndex, row, column) == AnswerDocument.GetCellText(answerSheetIndex, row, column);
        }

        protected bool IsSameString(int workSheetIndex, int answerSheetIndex, int row, string columnLetter, SheetIndexType indexType = SheetIndexType.Separate)
        {
            return IsSameString(workSheetIndex, answerSheetIndex, row, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), indexType);
        }

        /// <summary>インデックスを 1 つだけ受け取る IsSameString</summary>
        protected bool IsSameString(int sheetIndex, int row, int column, SheetIndexType indexType)
        {
            return IsSameString(sheetIndex, GetAnswerSheetIndex(sheetIndex), row, column);
        }

        /// <summary>両方のブックの同じ名前のシートで比べる IsSameString</summary>
        protected bool IsSameString(string sheetName, int row, int column)
        {
            // The sheet is looked up by name in each workbook separately, so it may sit at
            // different positions. If it is missing from either workbook, HasSheets fails.
            return IsSameString(WorkDocument.GetSheetIndex(sheetName), AnswerDocument.GetSheetIndex(sheetName), row, column);
        }

        protected bool IsSameString(string sheetName, int row, string columnLetter)
        {
            return IsSameString(sheetName, row, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter));
        }

        /// <summary>範囲 (両端を含む) のすべてのセルの文字列が同じなら True</summary>
        protected bool IsSameString(int workSheetIndex, int answerSheetIndex, int startRow, string startColumnLetter, int endRow, string endColumnLetter, SheetIndexType indexType = SheetIndexType.Separate)
        {
            int startColumn = SpreadsheetDocument.GetColumnNumberFromLetter(startColumnLetter);
            int endColumn = SpreadsheetDocument.GetColumnNumberFromLetter(endColumnLetter);
            // Rows are the outer loop and both ends are inclusive, so B2 to C3 checks B2, C2, B3
            // and C3 and stops at the first difference. An end before the start checks nothing and
            // returns true.
            for (int row = startRow; row <= endRow; row++)
            {
                for (int column = startColumn; column <= endColumn; column++)
                {
                    if (!IsSameString(workSheetIndex, answerSheetIndex, row, column)) return false;
                }
            }
            return true;
        }

        /// <summary>インデックスを 1 つだけ受け取る範囲の IsSameString</summary>
        protected bool IsSameString(int sheetIndex, int startRow, string startColumnLetter, int endRow, string endColumnLetter, SheetIndexType indexType)
        {
            return IsSameString(sheetIndex, GetAnswerSheetIndex(sheetIndex), startRow, startColumnLetter, endRow, endColumnLetter);
        }

        /// <summary>セルに保存された値 (数式の結果) が同じなら True。数値は数値として比べる</summary>
        protected bool IsSameValueCached(int workSheetIndex, int answerSheetIndex, int row, int column, SheetIndexType indexType)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            string work = WorkDocument.GetCellText(workSheetIndex, row, column);
            string answer = AnswerDocument.GetCellText(answerSheetIndex, row, column);
            double workValue, answerValue;
            // The texts are compared as numbers only when both parse as invariant-culture numbers.
            // Otherwise, for example when either cell is empty or holds "1,5", the raw texts must
            // match.
            if (double.TryParse(work, NumberStyles.Float, CultureInfo.InvariantCulture, out workValue)
                && double.TryParse(answer, NumberStyles.Float, CultureInfo.InvariantCulture, out answerValue))
            {
                // The tolerance is relative to the answer but never below 1e-9. For an answer of
                // 1000 it is 1e-6, so 1000.0000005 passes; for an answer of 0.5 it stays 1e-9.
                return Math.Abs(workValue - answerValue) <= 1e-9 * Math.Max(1, Math.Abs(answerValue));
            }
            return work == answer;
        }

        #endregion

        #region セルの書式

        /// <summary>
        /// セルの書式 (表示形式、フォント、塗りつぶし、罫線) が同じなら True。配置は IsSameCellAlignment で比べる。
        /// expectedNumberFormats があり、解答の表示形式がその中にあれば、受験者の表示形式もその中にあればよい。
        /// flag は呼び出し側が常に False を渡すもので、使わない
        /// </summary>
        protected bool IsSameCellStyle(int workSheetIndex, int row, int column, int answerSheetIndex, List<string> expectedNumberFormats = null, bool flag = false)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            var workStyles = WorkDocument.GetStyleSheet();
            var answerStyles = AnswerDocument.GetStyleSheet();
            var work = WorkDocument.GetCellFormat(workSheetIndex, row, column, true);
            var answer = AnswerDocument.GetCellFormat(answerSheetIndex, row, column, true);
            string workFormat = SpreadsheetDocument.NumberFormatOf(workStyles, work);
            string answerFormat = SpreadsheetDocument.NumberFormatOf(answerStyles, answer);
            // When the answer's format is one of the accepted ones, any accepted format in the
            // work cell counts. For example, with {"0.0", "#,##0.0"} and an answer of "0.0", a
            // work cell using "#,##0.0" passes. In every other case the two format codes must be
            // equal.
            bool sameFormat = expectedNumberFormats != null && expectedNumberFormats.Contains(answerFormat)
                ? expectedNumberFormats.Contains(workFormat)
                : workFormat == answerFormat;
            // Font, fill and border are compared as canonical element keys, so attribute order and
            // the case of values such as colors do not matter.
            return sameFormat
                && IsSameFont(SpreadsheetDocument.FontOf(workStyles, work), SpreadsheetDocument.FontOf(answerStyles, answer))
                && IsSameFill(SpreadsheetDocument.FillOf(workStyles, work), SpreadsheetDocument.FillOf(answerStyles, answer))
                && SameKey(SpreadsheetDocument.BorderOf(workStyles, work), SpreadsheetDocument.BorderOf(answerStyles, answer));
        }

        /// <summary>
        /// セルのスタイル (名前付きのスタイル) が同じなら True。組み込みスタイルは番号で、それ以外は名前で比べ、
        /// スタイルの書式 (cellStyleXfs の要素) もそれぞれのブックで引いて比べる。両方 Nothing なら True
        /// </summary>
        protected bool IsSameCellStyleFull(S.CellStyle work, S.CellStyle answer)
        {
            if (work == null || answer == null) return work == null && answer == null;
            // Built-in styles are matched by id together with outline level, where a missing level
            // counts as 0. When either side lacks a built-in id, the names decide, so a built-in
            // style and a custom style with the same name can match.
            bool sameName = work.BuiltinId != null && answer.BuiltinId != null
                ? work.BuiltinId.Value == answer.BuiltinId.Value && (work.OutlineLevel?.Value ?? 0) == (answer.OutlineLevel?.Value ?? 0)
                : work.Name?.Value == answer.Name?.Value;
            if (!sameName) return false;
            // The style sheet is found from each element itself, so each side's FormatId is
            // resolved in its own workbook. A missing FormatId means the first cellStyleXfs entry.
            var workStyles = work.Ancestors<S.Stylesheet>().FirstOrDefault();
            var answerStyles = answer.Ancestors<S.Stylesheet>().FirstOrDefault();
            var workXf = workStyles?.CellStyleFormats?.Elements<S.CellFormat>().ElementAtOrDefault((int)(work.FormatId?.Value ?? 0));
            var answerXf = answerStyles?.CellStyleFormats?.Elements<S.CellFormat>().ElementAtOrDefault((int)(answer.FormatId?.Value ?? 0));
            // If neither workbook has the referenced entry, the styles count as equal; if only one
            // has it, they differ.
            if (workXf == null || answerXf == null) return workXf == null && answerXf == null;
            return SpreadsheetDocument.NumberFormatOf(workStyles, workXf) == SpreadsheetDocument.NumberFormatOf(answerStyles, answerXf)
                && IsSameFont(SpreadsheetDocument.FontOf(workStyles, workXf), SpreadsheetDocument.FontOf(answerStyles, answerXf))
                && IsSameFill(SpreadsheetDocument.FillOf(workStyles, workXf), SpreadsheetDocument.FillOf(answerStyles, answerXf))
                && SameKey(SpreadsheetDocument.BorderOf(workStyles, workXf), SpreadsheetDocument.BorderOf(answerStyles, answerXf))
                && IsSameAlignment(workXf.Alignment, answerXf.Alignment);
        }

        /// <summary>
        /// These are the values taken for absent alignment attributes, so a missing attribute
        /// compares equal to one written with this value.
        /// </summary>
        private static readonly Dictionary<string, string> AlignmentDefaults = new Dictionary<string, string>
        {
            { "horizontal", "general" }, { "vertical", "bottom" }, { "wrapText", "0" }, { "indent", "0" },
            { "textRotation", "0" }, { "shrinkToFit", "0" }, { "readingOrder", "0" }, { "justifyLastLine", "0" }, { "relativeIndent", "0" },
        };

        /// <summary>配置 (横位置、縦位置、折り返し、インデント、回転、縮小) が同じなら True。無い側は既定値とする</summary>
        protected bool IsSameAlignment(S.Alignment work, S.Alignment answer)
        {
            Func<S.Alignment, string> key = a => string.Join(";", AlignmentDefaults.Select(d =>
            {
                // OpenXmlAttribute is a struct, so FirstOrDefault yields one with a null Value
                // when the attribute is absent, and the default is used instead. A null alignment
                // uses every default.
                string value = a?.GetAttributes().FirstOrDefault(x => x.LocalName == d.Key).Value ?? d.Value;
                // Boolean attributes may be written as true/false or as 1/0, so both forms become
                // 1/0. For example, no alignment at all and wrapText="0" give the same key, while
                // wrapText="true" differs.
                return value == "true" ? "1" : value == "false" ? "0" : value;
            }));
            return key(work) == key(answer);
        }

        protected bool IsSameCellAlignment(int workSheetIndex, int row, int column, int answerSheetIndex)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            return IsSameAlignment(WorkDocument.GetCellFormat(workSheetIndex, row, column, true)?.Alignment,
                AnswerDocument.GetCellFormat(answerSheetIndex, row, column, true)?.Alignment);
        }

        /// <summary>セルの塗りつぶし (パターンと色) が同じなら True</summary>
        protected bool IsSameCellFill(int workSheetIndex, int row, int column, int answerSheetIndex)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            return IsSameFill(
                SpreadsheetDocument.FillOf(WorkDocument.GetStyleSheet(), WorkDocument.GetCellFormat(workSheetIndex, row, column, true)),
                SpreadsheetDocument.FillOf(AnswerDocument.GetStyleSheet(), AnswerDocument.GetCellFormat(answerSheetIndex, row, column, true)));
        }

        protected bool IsSameCellFill(int workSheetIndex, int row, string columnLetter, int answerSheetIndex)
        {
            return IsSameCellFill(workSheetIndex, row, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex);
        }

        /// <summary>塗りつぶしが同じなら True。両方 Nothing なら True</summary>
        protected bool IsSameFill(S.Fill work, S.Fill answer)
        {
            return SameKey(work, answer);
        }

        private bool IsSameCellFont(int workSheetIndex, int row, int column, int answerSheetIndex, Func<S.Font, S.Font, bool> compare)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            // GetCellFont is read on both sides and the given comparison decides, so one
            // sheet-and-cell path serves the size check and the color check.
            return compare(WorkDocument.GetCellFont(workSheetIndex, row, column), AnswerDocument.GetCellFont(answerSheetIndex, row, column));
        }

        protected bool IsSameCellFontSize(int workSheetIndex, int row, int column, int answerSheetIndex)
        {
            return IsSameCellFont(workSheetIndex, row, column, answerSheetIndex, IsSameCellFontSize);
        }

        /// <summary>フォントサイズが同じなら True (条件付き書式のフォントなど、Nothing でもよい)</summary>
        protected bool IsSameCellFontSize(S.Font work, S.Font answer)
        {
            // Null propagation makes a missing font or size equal to another missing one, but
            // never equal to a set size.
            return work?.FontSize?.Val?.Value == answer?.FontSize?.Val?.Value;
        }

        protected bool IsSameCellFontColor(int workSheetIndex, int row, int column, int answerSheetIndex)
        {
            return IsSameCellFont(workSheetIndex, row, column, answerSheetIndex, IsSameCellFontColor);
        }

        protected bool IsSameCellFontColor(int workSheetIndex, int row, string columnLetter, int answerSheetIndex)
        {
            return IsSameCellFontColor(workSheetIndex, row, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex);
        }

        /// <summary>フォントの色 (RGB、テーマと濃淡、インデックス) が同じなら True</summary>
        protected bool IsSameCellFontColor(S.Font work, S.Font answer)
        {
            // Because the canonical key is used, an empty color element counts the same as no
            // color.
            return SameKey(work?.Color, answer?.Color);
        }

        /// <summary>太字が同じなら True (要素があり val が無いときは太字)</summary>
        protected bool IsSameCellFontBold(S.Font work, S.Font answer)
        {
            return IsOn(work?.Bold) == IsOn(answer?.Bold);
        }

        protected bool IsSameCellFontItalic(S.Font work, S.Font answer)
        {
            return IsOn(work?.Italic) == IsOn(answer?.Italic);
        }

        /// <summary>下線の種類が同じなら True (要素があり val が無いときは一重下線)</summary>
        protected bool IsSameCellFontUnderLine(S.Font work, S.Font answer)
        {
            // A missing underline element means none, and an element without val means single, so
            // <u/> equals <u val="single"/>.
            Func<S.Font, string> kind = f => f?.Underline == null ? "none" : f.Underline.Val?.InnerText ?? "single";
            return kind(work) == kind(answer);
        }

        private static bool IsOn(S.BooleanPropertyType value)
        {
            // An element that is present without a val attribute is on, as in <b/>. A missing
            // element is off.
            return value != null && (value.Val == null || value.Val.Value);
        }

        /// <summary>フォント全体 (名前、サイズ、色、太字、斜体、下線など) が同じなら True。両方 Nothing なら True</summary>
        protected bool IsSameFont(S.Font work, S.Font answer)
        {
            return SameKey(work, answer);
        }

        /// <summary>列幅の差が tolerance 以下なら True</summary>
        protected bool IsSameColumnWidth(int workSheetIndex, int answerSheetIndex, int columnNumber, double tolerance)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            // The tolerance is absolute, in column-width units. With a tolerance of 0.5, widths of
            // 8.43 and 8.88 differ by 0.45 and pass.
            return Math.Abs(WorkDocument.GetColumnWidth(workSheetIndex, columnNumber) - AnswerDocument.GetColumnWidth(answerSheetIndex, columnNumber)) <= tolerance;
        }

        #endregion

        #region 条件付き書式

        /// <summary>
        /// 範囲の条件付き書式 (拡張のものを含む) が同じなら True。ルールを優先順位の順に比べ、種類、演算子、書式、
        /// 数式を比べる。数式は expectedFormulas のどれか、または解答の数式と一致すればよい。両方とも無ければ True
        /// </summary>
        protected bool IsSameConditionalFormatting(int workSheetIndex, string address, int answerSheetIndex, List<string> expectedFormulas = null)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            // Rules from every conditionalFormatting block matching the address are pooled and
            // stably sorted by priority, so only their relative order counts. Priorities 1 and 2
            // in one file still pair up with priorities 3 and 4 in the other.
            var workRules = WorkDocument.FindConditionalFormattings(workSheetIndex, address).SelectMany(cf => cf.Elements<S.ConditionalFormattingRule>())
                .OrderBy(r => r.Priority?.Value ?? 0).ToList();
            var answerRules = AnswerDocument.FindConditionalFormattings(answerSheetIndex, address).SelectMany(cf => cf.Elements<S.ConditionalFormattingRule>())
                .OrderBy(r => r.Priority?.Value ?? 0).ToList();
            if (workRules.Count != answerRules.Count) return false;
            for (int i = 0; i < workRules.Count; i++)
            {
                var work = workRules[i];
                var answer = answerRules[i];
                // Priority and dxfId are left out of the key: the order is already fixed by the
                // sort, and the differential formats are compared by content below. Formula
                // children are not part of the key and are checked next.
                if (Key(work, "priority", "dxfId") != Key(answer, "priority", "dxfId")) return false;
                var workFormulas = work.Elements<S.Formula>().Select(f => f.Text).ToList();
                var answerFormulas = answer.Elements<S.Formula>().Select(f => f.Text).ToList();
                if (workFormulas.Count != answerFormulas.Count) return false;
                for (int j = 0; j < workFormulas.Count; j++)
                {
                    // Each formula may match an accepted alternative instead of the answer's
                    // formula at the same position.
                    bool listed = expectedFormulas != null && expectedFormulas.Any(e => NormalizeFormula(e) == NormalizeFormula(workFormulas[j]));
                    if (!listed && NormalizeFormula(workFormulas[j]) != NormalizeFormula(answerFormulas[j])) return false;
                }
                // A rule without a format id gets null, which matches another rule without one or
                // one whose differential format is empty.
                var workFormat = work.FormatId == null ? null : WorkDocument.GetDifferentialFormat((int)work.FormatId.Value);
                var answerFormat = answer.FormatId == null ? null : AnswerDocument.GetDifferentialFormat((int)answer.FormatId.Value);
                if (!SameKey(workFormat, answerFormat)) return false;
            }
            // Extended (x14) rules are compared as sorted lists of keys without id and priority.
            // Their order does not matter, but how many times each rule appears does.
            var workX14 = WorkDocument.FindX14ConditionalFormattings(workSheetIndex, address)
                .SelectMany(cf => cf.Elements<DocumentFormat.OpenXml.Office2010.Excel.ConditionalFormattingRule>()).Select(r => Key(r, "id", "priority")).ToList();
            var answerX14 = AnswerDocument.FindX14ConditionalFormattings(answerSheetIndex, address)
                .SelectMany(cf => cf.Elements<DocumentFormat.OpenXml.Office2010.Excel.ConditionalFormattingRule>()).Select(r => Key(r, "id", "priority")).ToList();
            return workX14.OrderBy(k => k).SequenceEqual(answerX14.OrderBy(k => k));
        }

        #endregion

        #region テーブルとフィルター

        /// <summary>テーブルスタイル (名前と 4 つの表示設定)、見出し行、集計行が同じなら True</summary>
        protected bool IsSameTableStyle(S.Table work, S.Table answer)
        {
            // Unlike most checks here, two missing tables return false.
            if (work == null || answer == null) return false;
            // A missing headerRowCount means one header row, and a missing totalsRowCount means
            // none.
            return SameKey(work.TableStyleInfo, answer.TableStyleInfo)
                && (work.HeaderRowCount?.Value ?? 1) == (answer.HeaderRowCount?.Value ?? 1)
                && (work.TotalsRowCount?.Value ?? 0) == (answer.TotalsRowCount?.Value ?? 0);
        }

        /// <summary>テーブルのフィルター (範囲と各列の条件) が同じなら True。reserved は呼び出し側が常に Nothing を渡すもので、使わない</summary>
        protected bool IsSameTableAutoFilter(S.Table work, S.Table answer, object reserved = null)
        {
            if (work == null || answer == null) return false;
            return SameKey(work.AutoFilter, answer.AutoFilter);
        }

        /// <summary>テーブルの範囲が同じなら True</summary>
        protected bool IsSameTableReference(S.Table work, S.Table answer)
        {
            if (work == null || answer == null) return false;
            // The reference is compared ignoring case, so a1:c5 matches A1:C5.
            return string.Equals(work.Reference?.Value, answer.Reference?.Value, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>テーブルの並べ替えの条件 (テーブルかフィルターの sortState) が同じなら True</summary>
        protected bool IsSameTableSortState(S.Table work, S.Table answer)
        {
            if (work == null || answer == null) return false;
            // When the table has no sort state of its own, the one stored inside its autoFilter is
            // used, so either placement compares.
            return SameKey(work.SortState ?? work.AutoFilter?.GetFirstChild<S.SortState>(),
                answer.SortState ?? answer.AutoFilter?.GetFirstChild<S.SortState>());
        }

        /// <summary>シートのフィルター (範囲と各列の条件) が同じなら True</summary>
        protected bool IsSameAutoFilter(int workSheetIndex, int answerSheetIndex)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            return SameKey(WorkDocument.GetWorkSheet(workSheetIndex).GetFirstChild<S.AutoFilter>(),
                AnswerDocument.GetWorkSheet(answerSheetIndex).GetFirstChild<S.AutoFilter>());
        }

        #endregion

        #region 印刷とシートの表示

        /// <summary>ヘッダーとフッターが同じなら True</summary>
        protected bool IsSameHeaderFooter(string sheetName)
        {
            int work = WorkDocument.GetSheetIndex(sheetName);
            int answer = AnswerDocument.GetSheetIndex(sheetName);
            if (!HasSheets(work, answer)) return false;
            // Header and footer texts are leaf text elements, so their text enters the key exactly
            // as written. Attribute values, by contrast, are upper-cased.
            return SameKey(WorkDocument.GetWorkSheet(work).GetFirstChild<S.HeaderFooter>(), AnswerDocument.GetWorkSheet(answer).GetFirstChild<S.HeaderFooter>());
        }

        /// <summary>印刷オプション (枠線、見出し、水平と垂直の中央) が同じなら True。flag は呼び出し側が常に False を渡すもので、使わない</summary>
        protected bool IsSamePrintOptions(int workSheetIndex, int answerSheetIndex, bool flag)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            // Each missing option counts as false, so no printOptions element equals one with all
            // four options off.
            Func<S.PrintOptions, string> key = p => string.Join(",", p?.GridLines?.Value ?? false, p?.Headings?.Value ?? false,
                p?.HorizontalCentered?.Value ?? false, p?.VerticalCentered?.Value ?? false);
            return key(WorkDocument.GetWorkSheet(workSheetIndex).GetFirstChild<S.PrintOptions>())
                == key(AnswerDocument.GetWorkSheet(answerSheetIndex).GetFirstChild<S.PrintOptions>());
        }

        /// <summary>印刷範囲 (_xlnm.Print_Area) が同じなら True。両方とも無ければ True</summary>
        protected bool IsSamePrintArea(int workSheetIndex, int answerSheetIndex)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            // The defined name's localSheetId is matched against the same index that was passed
            // in. A print area is found only when that index equals the sheet's localSheetId, and
            // its reference text must then match exactly.
            Func<SpreadsheetDocument, int, string> area = (doc, i) => doc.GetDefinedNames(i)
                .FirstOrDefault(n => n.Name?.Value == "_xlnm.Print_Area" && n.LocalSheetId?.Value == i)?.Text;
            return area(WorkDocument, workSheetIndex) == area(AnswerDocument, answerSheetIndex);
        }

        /// <summary>印刷の向きが同じなら True (指定なしは縦)</summary>
        protected bool IsSamePageOrientation(int workSheetIndex, int answerSheetIndex)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            // Only an explicit landscape counts, so a missing page setup, portrait and the default
            // value all compare equal.
            Func<S.PageSetup, bool> landscape = p => p?.Orientation?.Value == S.OrientationValues.Landscape;
            return landscape(WorkDocument.GetPageSetup(workSheetIndex)) == landscape(AnswerDocument.GetPageSetup(answerSheetIndex));
        }

        /// <summary>用紙サイズが同じなら True (指定なしは 1)</summary>
        protected bool IsSamePaperSize(int workSheetIndex, int answerSheetIndex)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            return (WorkDocument.GetPageSetup(workSheetIndex)?.PaperSize?.Value ?? 1) == (AnswerDocument.GetPageSetup(answerSheetIndex)?.PaperSize?.Value ?? 1);
        }

        /// <summary>余白 (上下左右、ヘッダー、フッター) が同じなら True。インデックスは 1 つ</summary>
        protected bool IsSamePageMargins(int sheetIndex, SheetIndexType indexType)
        {
            int answerSheetIndex = GetAnswerSheetIndex(sheetIndex);
            if (!HasSheets(sheetIndex, answerSheetIndex)) return false;
            // Absent margins take these values, so a sheet without pageMargins equals one that
            // writes them out. Each pair of margins must agree within 1e-6.
            Func<S.PageMargins, double[]> values = m => new[]
            {
                m?.Left?.Value ?? 0.7, m?.Right?.Value ?? 0.7, m?.Top?.Value ?? 0.75,
                m?.Bottom?.Value ?? 0.75, m?.Header?.Value ?? 0.3, m?.Footer?.Value ?? 0.3,
            };
            var work = values(WorkDocument.GetWorkSheet(sheetIndex).GetFirstChild<S.PageMargins>());
            var answer = values(AnswerDocument.GetWorkSheet(answerSheetIndex).GetFirstChild<S.PageMargins>());
            return work.Zip(answer, (w, a) => Math.Abs(w - a) < 1e-6).All(b => b);
        }

        /// <summary>最初のシートビューの設定 (倍率、枠線、見出し、ゼロ値、表示の種類) が同じなら True。インデックスは 1 つ</summary>
        protected bool IsSameSheetViewValues(int sheetIndex, SheetIndexType indexType)
        {
            int answerSheetIndex = GetAnswerSheetIndex(sheetIndex);
            if (!HasSheets(sheetIndex, answerSheetIndex)) return false;
            // Missing settings take the values shown. A sheet without a sheetView therefore equals
            // one with zoom 100, grid lines, headers and zeros on, and the normal view.
            Func<S.SheetView, string> key = v => string.Join(",", v?.ZoomScale?.Value ?? 100, v?.ShowGridLines?.Value ?? true,
                v?.ShowRowColHeaders?.Value ?? true, v?.ShowZeros?.Value ?? true, v?.View?.InnerText ?? "normal");
            return key(WorkDocument.GetSheetViews(sheetIndex)?.GetFirstChild<S.SheetView>())
                == key(AnswerDocument.GetSheetViews(answerSheetIndex)?.GetFirstChild<S.SheetView>());
        }

        /// <summary>結合セル (またはその左上のセル) のハイパーリンクのリンク先、場所、ヒントが同じなら True</summary>
        protected bool IsSameMergeCellHyperLink(int workSheetIndex, string mergeReference, int answerSheetIndex)
        {
            if (!HasSheets(workSheetIndex, answerSheetIndex)) return false;
            Func<SpreadsheetDocument, int, string> key = (doc, i) =>
            {
                // A link counts if its ref is the whole merged range or only its top-left cell,
                // ignoring case. For C3:E3, either C3:E3 or C3 matches, and the first such link in
                // the sheet is used.
                var link = doc.GetWorkSheet(i).GetFirstChild<S.Hyperlinks>()?.Elements<S.Hyperlink>().FirstOrDefault(h =>
                    string.Equals(h.Reference?.Value, mergeReference, StringComparison.OrdinalIgnoreCase)
                    || string.Equals(h.Reference?.Value, mergeReference.Split(':')[0], StringComparison.OrdinalIgnoreCase));
                // A sheet with no matching link gives null, so no link on both sides counts as the
                // same.
                return link == null ? null : doc.GetHyperlinkTarget(i, link) + "|" + link.Location?.Value + "|" + link.Tooltip?.Value;
            };
            return key(WorkDocument, workSheetIndex) == key(AnswerDocument, answerSheetIndex);
        }

        #endregion

        /// <summary>要素の内容が同じなら True。両方 Nothing なら True。属性も子要素も無い要素は無いものとする</summary>
        private static bool SameKey(OpenXmlElement work, OpenXmlElement answer)
        {
            return Key(work) == Key(answer);
        }

        /// <summary>
        /// 要素を比較用の文字列にする。属性は名前順に並べ、改訂用の識別子 (xr:uid など) と ignore の属性を除く。
        /// 子要素は順に並べ、拡張 (extLst) と数式 (formula、別に比べる) は除く
        /// </summary>
        private static string Key(OpenXmlElement element, params string[] ignore)
        {
            // An element with no attributes left, no children and no text gives the same empty key
            // as null, so <fill/> and a missing fill compare equal. This holds only at the top
            // level; children keep their full keys.
            string key = ElementKey(element, ignore);
            return element == null || key == element.LocalName + ":()" ? "" : key;
        }

        private static string ElementKey(OpenXmlElement element, string[] ignore)
        {
            if (element == null) return "";
            // Attributes in a namespace containing /revision, and those named in ignore, are
            // dropped. The rest become name=VALUE with the value upper-cased and are sorted
            // ordinally, so attribute order and the case of hex colors do not matter. Values are
            // otherwise kept as written, so 1 and true differ.
            var attributes = element.GetAttributes()
                .Where(a => !ignore.Contains(a.LocalName) && !(a.NamespaceUri ?? "").Contains("/revision"))
                .Select(a => a.LocalName + "=" + (a.Value ?? "").ToUpperInvariant()).OrderBy(a => a, StringComparer.Ordinal);
            // Children keep document order and are keyed without the ignore list, so that list
            // applies only to the top element. extLst and formula children are left out at every
            // level.
            var children = element.ChildElements.Where(c => c.LocalName != "extLst" && c.LocalName != "formula")
                .Select(c => ElementKey(c, new string[0]));
            string text = element is OpenXmlLeafTextElement ? element.InnerText : "";
            // For example, <color rgb="ff0000"/> becomes color:rgb=FF0000(), and a font holding
            // only that color becomes font:(color:rgb=FF0000()).
            return element.LocalName + ":" + string.Join(" ", attributes) + "(" + string.Join(",", children) + ")" + text;
        }
    }
}
