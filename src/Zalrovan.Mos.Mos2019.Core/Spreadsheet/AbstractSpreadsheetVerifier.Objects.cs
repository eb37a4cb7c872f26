/*
 * Compares charts, sparklines, pivot tables and caches, timelines, consolidation, data validation,
 * comments, cell watches and protection between the work and answer workbooks. Most checks either
 * reduce each side to a string or a sorted list, or walk both element trees in parallel with
 * IsSameObjectTree, IsSameObjectAttributes and IsSameObjectChildren. Those tree helpers drop
 * namespaced attributes and extLst children, treat true/false as 1/0, and skip the attributes
 * named in the ignore list at every depth. PivotVolatileAttributes is the ignore list used for
 * pivot comparisons. Checks that look up a sheet return false when it is missing on either side.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using A = DocumentFormat.OpenXml.Drawing;
using C = DocumentFormat.OpenXml.Drawing.Charts;
using S = DocumentFormat.OpenXml.Spreadsheet;
using X14 = DocumentFormat.OpenXml.Office2010.Excel;
using X15 = DocumentFormat.OpenXml.Office2013.Excel;
using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// グラフ、スパークライン、ピボットテーブル、タイムライン、統合、入力規則、コメント、ウォッチ、保護の比較。
    /// 要素を 2 つ受け取るメソッドは、両方 Nothing なら True、片方だけなら False (ピボットテーブルの部品は例外)。
    /// 保存のたびに Excel が書き換える ID、ハッシュ、ソルト、バージョン、更新日時は比べない。
    /// </summary>
    public abstract partial class AbstractSpreadsheetVerifier
    {
        /// <summary>ピボットテーブルとキャッシュで比べない属性 (ID、バージョン、更新の記録、書式の番号、連番)</summary>
        private static readonly string[] PivotVolatileAttributes =
        {
            "cacheId", "createdVersion", "updatedVersion", "minRefreshableVersion", "refreshedVersion",
            "refreshedBy", "refreshedDate", "refreshedDateIso", "upgradeOnRefresh", "invalid",
            "chartFormat", "id", "dxfId", "priority",
        };

        #region グラフ

        /// <summary>グラフの真偽値の要素 (データラベルの表示など) が同じなら True。要素が無ければ偽、val が無ければ真</summary>
        protected bool IsSameBooleanTypeVal<T>(T work, T answer) where T : C.BooleanType
        {
            return BooleanTypeValue(work) == BooleanTypeValue(answer);
        }

        private static bool BooleanTypeValue(C.BooleanType element)
        {
            // A present element without val counts as true, as in <c:showMarker/>. A missing
            // element counts as false, so a missing element equals val="0".
            return element != null && (element.Val == null || element.Val.Value);
        }

        /// <summary>グラフタイトルが同じなら True。段落の数、文字列 (ラン)、セル参照を比べる。両方タイトルが無ければ True</summary>
        protected bool IsSameGraphTitle(C.Chart work, C.Chart answer)
        {
            // When either chart is null, == holds only if both are, so two missing charts or
            // titles match and one missing one does not.
            if (work == null || answer == null) return work == answer;
            C.Title workTitle = work.Title, answerTitle = answer.Title;
            if (workTitle == null || answerTitle == null) return workTitle == answerTitle;
            // Run texts are joined across paragraphs, so the paragraph count is checked separately
            // to tell line breaks apart. A title taken from a cell has its reference compared
            // through FormulaText.
            return workTitle.Descendants<A.Paragraph>().Count() == answerTitle.Descendants<A.Paragraph>().Count()
                && GraphTitleText(workTitle) == GraphTitleText(answerTitle)
                && FormulaText(workTitle) == FormulaText(answerTitle);
        }

        private static string GraphTitleText(C.Title title)
        {
            // Every run's text is joined with no separator, and a title without rich text gives an
            // empty string.
            return string.Concat(title.ChartText?.Descendants<A.Run>().Select(r => r.Text?.Text) ?? Enumerable.Empty<string>());
        }

        /// <summary>棒グラフが同じなら True。向き、種類 (集合、積み上げなど)、系列の参照を比べる</summary>
        protected bool IsSameBarChart(C.BarChart work, C.BarChart answer)
        {
            if (work == null || answer == null) return work == answer;
            return IsSameVal_OpenXmlSimpleType(work.BarDirection?.Val, answer.BarDirection?.Val)
                && IsSameVal_OpenXmlSimpleType(work.BarGrouping?.Val, answer.BarGrouping?.Val,
                    new EnumValue<C.BarGroupingValues>(C.BarGroupingValues.Clustered))
                && IsSameChartSeries(work, answer);
        }

        /// <summary>折れ線グラフが同じなら True。種類、マーカーの表示、系列の参照とマーカーの形を比べる</summary>
        protected bool IsSameLineChart(C.LineChart work, C.LineChart answer)
        {
            if (work == null || answer == null) return work == answer;
            // A missing showMarker counts as false, so it equals an explicit val="0".
            return IsSameVal_OpenXmlSimpleType(work.Grouping?.Val, answer.Grouping?.Val,
                    new EnumValue<C.GroupingValues>(C.GroupingValues.Standard))
                && IsSameBooleanTypeVal(work.GetFirstChild<C.ShowMarker>(), answer.GetFirstChild<C.ShowMarker>())
                && IsSameChartSeries(work, answer);
        }

        /// <summary>レーダーチャートが同じなら True。スタイルと系列の参照を比べる</summary>
        protected bool IsSameRadarChart(C.RadarChart work, C.RadarChart answer)
        {
            if (work == null || answer == null) return work == answer;
            return IsSameVal_OpenXmlSimpleType(work.RadarStyle?.Val, answer.RadarStyle?.Val,
                    new EnumValue<C.RadarStyleValues>(C.RadarStyleValues.Standard))
                && IsSameChartSeries(work, answer);
        }

        /// <summary>系列 (c:ser) を文書の順に組にして、系列名、項目、値の参照とマーカーの形を比べる</summary>
        private static bool IsSameChartSeries(OpenXmlElement work, OpenXmlElement answer)
        {
            // Series are paired by their position in the chart's XML, so the same series in
            // another order fail.
            var workSeries = work.Elements().Where(e => e.LocalName == "ser").ToList();
            var answerSeries = answer.Elements().Where(e => e.LocalName == "ser").ToList();
            if (workSeries.Count != answerSeries.Count) return false;
            for (int i = 0; i < workSeries.Count; i++)
            {
                // For the name, the categories and the values, a part missing on both sides
                // matches and a part missing on only one side fails.
                foreach (string part in new[] { "tx", "cat", "val" })
                {
                    var workElement = workSeries[i].Elements().FirstOrDefault(e => e.LocalName == part);
                    var answerElement = answerSeries[i].Elements().FirstOrDefault(e => e.LocalName == part);
                    if (SeriesSource(workElement) != SeriesSource(answerElement)) return false;
                }
                if (MarkerSymbol(workSeries[i]) != MarkerSymbol(answerSeries[i])) return false;
            }
            return true;
        }

        /// <summary>系列の参照式。参照でなく値が直接書かれているときはその文字列</summary>
        private static string SeriesSource(OpenXmlElement element)
        {
            if (element == null) return null;
            string formula = FormulaText(element);
            // A part that uses references is compared by its c:f texts joined with ";", for
            // example Sheet1!$B$2:$B$5. A literal part falls back to its inner text, which is its
            // values run together.
            return formula.Length > 0 ? formula : element.InnerText;
        }

        private static string FormulaText(OpenXmlElement element)
        {
            return string.Join(";", element.Descendants<C.Formula>().Select(f => f.Text));
        }

        private static string MarkerSymbol(OpenXmlElement series)
        {
            // A series that sets no marker symbol gives null, so it matches only another series
            // without one.
            return series.GetFirstChild<C.Marker>()?.Symbol?.Val?.InnerText;
        }

        /// <summary>
        /// アンカーの位置が fromRow 行 fromColumn 列から toRow 行 toColumn 列までなら True。行は 1 始まり、列は文字
        /// </summary>
        protected bool IsSameCellAddress(Xdr.TwoCellAnchor anchor, int fromRow, string fromColumn, int toRow, string toColumn)
        {
            // Both markers must exist. Only rows and columns are checked, never the offsets within
            // a cell.
            if (anchor?.FromMarker == null || anchor.ToMarker == null) return false;
            return MarkerIs(anchor.FromMarker.RowId, fromRow) && MarkerIs(anchor.FromMarker.ColumnId, SpreadsheetDocument.GetColumnNumberFromLetter(fromColumn))
                && MarkerIs(anchor.ToMarker.RowId, toRow) && MarkerIs(anchor.ToMarker.ColumnId, SpreadsheetDocument.GetColumnNumberFromLetter(toColumn));
        }

        private static bool MarkerIs(OpenXmlLeafTextElement marker, int oneBased)
        {
            // Drawing markers count from 0 while callers pass 1-based rows, so a fromRow of 3
            // matches a row marker holding 2. Marker text that does not parse fails.
            return marker != null && int.TryParse(marker.Text, out int value) && value == oneBased - 1;
        }

        #endregion

        #region スパークライン

        /// <summary>
        /// セルのスパークラインが同じなら True。グループの設定 (種類、マーカー、色など) とデータ範囲を比べる。
        /// 両方に無ければ True。シートが無ければ False
        /// </summary>
        protected bool IsSameSparkLine(int workSheetIndex, int answerSheetIndex, int row, string columnLetter)
        {
            var workSheet = WorkDocument.GetWorkSheet(workSheetIndex);
            var answerSheet = AnswerDocument.GetWorkSheet(answerSheetIndex);
            if (workSheet == null || answerSheet == null) return false;
            // The address is built as the upper-cased letter followed by the row, so "b" and 5
            // give "B5". It must equal the sparkline's sqref text exactly.
            string address = columnLetter.ToUpperInvariant() + row;
            var work = FindSparkline(workSheet, address);
            var answer = FindSparkline(answerSheet, address);
            if (work == null || answer == null) return work == answer;
            // The group's settings are compared without its sparklines list, so other sparklines
            // in the same group do not matter. The matched sparkline's data range is then checked
            // alone.
            return IsSameObjectTree(work.Item1, answer.Item1, new string[0], "sparklines")
                && work.Item2.Formula?.Text == answer.Item2.Formula?.Text;
        }

        private static Tuple<X14.SparklineGroup, X14.Sparkline> FindSparkline(S.Worksheet sheet, string address)
        {
            // Searches every sparkline group in document order and returns the first sparkline
            // with that sqref, paired with its group.
            return sheet.Descendants<X14.SparklineGroup>()
                .SelectMany(g => g.Descendants<X14.Sparkline>().Select(s => Tuple.Create(g, s)))
                .FirstOrDefault(t => t.Item2.ReferenceSequence?.Text == address);
        }

        #endregion

        #region ピボットテーブル

        /// <summary>
        /// ピボットテーブルの部品が同じなら True。定義全体と元データ (cacheSource) を比べる。
        /// どちらかが Nothing なら False
        /// </summary>
        protected bool IsSamePivotTablePart(PivotTablePart work, PivotTablePart answer)
        {
            // Unlike the other pivot checks, two missing parts return false.
            if (work == null || answer == null) return false;
            // From the cache, only its source is compared here, not its fields.
            return IsSamePivotTableDefinition(work.PivotTableDefinition, answer.PivotTableDefinition)
                && IsSameObjectTree(work.PivotTableCacheDefinitionPart?.PivotCacheDefinition?.CacheSource,
                    answer.PivotTableCacheDefinitionPart?.PivotCacheDefinition?.CacheSource, PivotVolatileAttributes);
        }

        /// <summary>
        /// ピボットテーブルの定義が同じなら True。名前以外の属性と、配置、フィールド、行と列の項目、値、フィルター、
        /// スタイルなどの子要素を比べる。拡張 (extLst) とグラフの書式 (chartFormats) は比べない
        /// </summary>
        protected bool IsSamePivotTableDefinition(S.PivotTableDefinition work, S.PivotTableDefinition answer)
        {
            if (work == null || answer == null) return work == answer;
            // The table name is ignored only on the definition itself. Nested elements still
            // compare their names unless listed in PivotVolatileAttributes, whose entries are
            // skipped at every depth.
            return IsSameObjectAttributes(work, answer, PivotVolatileAttributes.Concat(new[] { "name" }).ToArray())
                && IsSameObjectChildren(work, answer, PivotVolatileAttributes, "chartFormats");
        }

        /// <summary>ピボットフィールドが同じなら True。withItems が True なら各フィールドのアイテムも比べる</summary>
        protected bool IsSamePivotTableDefinition_PivotFields(S.PivotTableDefinition work, S.PivotTableDefinition answer, bool withItems)
        {
            if (work == null || answer == null) return work == answer;
            // A field list present on only one side fails, and no list on both sides passes.
            if (work.PivotFields == null || answer.PivotFields == null) return work.PivotFields == answer.PivotFields;
            var workFields = work.PivotFields.Elements<S.PivotField>().ToList();
            var answerFields = answer.PivotFields.Elements<S.PivotField>().ToList();
            if (workFields.Count != answerFields.Count) return false;
            for (int i = 0; i < workFields.Count; i++)
            {
                // Fields are paired by position. With withItems false, only each pivotField's own
                // attributes are compared, so the item lists may differ.
                bool same = withItems
                    ? IsSameObjectTree(workFields[i], answerFields[i], PivotVolatileAttributes)
                    : IsSameObjectAttributes(workFields[i], answerFields[i], PivotVolatileAttributes);
                if (!same) return false;
            }
            return true;
        }

        /// <summary>行の項目 (rowItems) が同じなら True</summary>
        protected bool IsSamePivotTableDefinition_RowItems(S.PivotTableDefinition work, S.PivotTableDefinition answer)
        {
            if (work == null || answer == null) return work == answer;
            return IsSameObjectTree(work.RowItems, answer.RowItems, PivotVolatileAttributes);
        }

        /// <summary>配置 (location: 範囲、見出しとデータの開始位置) が同じなら True</summary>
        protected bool IsSamePivotTableDefinition_Location(S.PivotTableDefinition work, S.PivotTableDefinition answer)
        {
            if (work == null || answer == null) return work == answer;
            return IsSameObjectTree(work.Location, answer.Location, PivotVolatileAttributes);
        }

        /// <summary>値フィールドが同じなら True。数と、順に組にした各フィールドの名前と元フィールドを比べる</summary>
        protected bool IsSamePivotTableDefinition_DataFields(S.PivotTableDefinition work, S.PivotTableDefinition answer)
        {
            if (work == null || answer == null) return work == answer;
            if (work.DataFields == null || answer.DataFields == null) return work.DataFields == answer.DataFields;
            // The count attribute is checked first, then the fields pair up in order. Field is the
            // source field index, so the same value fields in another order fail.
            if (!IsSameVal_OpenXmlSimpleType(work.DataFields.Count, answer.DataFields.Count)) return false;
            var workFields = work.DataFields.Elements<S.DataField>().ToList();
            var answerFields = answer.DataFields.Elements<S.DataField>().ToList();
            if (workFields.Count != answerFields.Count) return false;
            for (int i = 0; i < workFields.Count; i++)
            {
                if (!IsSameVal_OpenXmlSimpleType(workFields[i].Name, answerFields[i].Name)) return false;
                if (!IsSameVal_OpenXmlSimpleType(workFields[i].Field, answerFields[i].Field)) return false;
            }
            return true;
        }

        /// <summary>ピボットテーブルの定義の要素自身の属性 (オプションの設定) が同じなら True。子要素は比べない</summary>
        protected bool IsSamePivotTableDefinitionOnlySelfAttribute(S.PivotTableDefinition work, S.PivotTableDefinition answer)
        {
            if (work == null || answer == null) return work == answer;
            return IsSameObjectAttributes(work, answer, PivotVolatileAttributes);
        }

        /// <summary>ピボットキャッシュの定義が同じなら True。属性、元データ、キャッシュフィールド (グループ化を含む) を比べる</summary>
        protected bool IsSamePivotCacheDefinition(S.PivotCacheDefinition work, S.PivotCacheDefinition answer)
        {
            if (work == null || answer == null) return work == answer;
            // The whole cache definition tree is compared, including cacheSource and cacheFields.
            // Refresh and version stamps are in the ignore list and may differ freely.
            return IsSameObjectTree(work, answer, PivotVolatileAttributes);
        }

        /// <summary>キャッシュフィールドだけを比べる。数と、順に組にした各フィールド (名前、数式、アイテム、グループ化)</summary>
        protected bool IsSamePivotCacheDefinition_CacheFields(S.PivotCacheDefinition work, S.PivotCacheDefinition answer)
        {
            if (work == null || answer == null) return work == answer;
            // Fields are paired by position, so a field moved to another place fails.
            return IsSameObjectTree(work.CacheFields, answer.CacheFields, PivotVolatileAttributes);
        }

        /// <summary>ピボットキャッシュの定義の要素自身の属性が同じなら True。更新日時、更新者、バージョンは比べない</summary>
        protected bool IsSamePivotCacheDefinitionOnlySelfAttribute(S.PivotCacheDefinition work, S.PivotCacheDefinition answer)
        {
            if (work == null || answer == null) return work == answer;
            return IsSameObjectAttributes(work, answer, PivotVolatileAttributes);
        }

        /// <summary>
        /// タイムラインの設定 (見出し、時間レベル、表示する要素、スタイル) が同じなら True。
        /// 名前、キャッシュ名、スクロール位置は比べない。選択した期間はキャッシュ側にあり、ここでは比べない
        /// </summary>
        protected bool IsSameTimeLine(X15.Timeline work, X15.Timeline answer)
        {
            if (work == null || answer == null) return work == answer;
            // Only the timeline's own attributes are compared, minus the three listed; child
            // elements are not examined.
            return IsSameObjectAttributes(work, answer, new[] { "name", "cache", "scrollPosition" });
        }

        #endregion

        #region 統合、入力規則、コメント、ウォッチ、保護

        /// <summary>
        /// 統合の設定が同じなら True。集計の方法、見出しの使い方、リンク、および sourceSheets のシートを指す
        /// 統合元の範囲 (順不同) を比べる
        /// </summary>
        protected bool IsSameDataConsolidate(S.DataConsolidate work, S.DataConsolidate answer, List<string> sourceSheets)
        {
            if (work == null || answer == null) return work == answer;
            // This false value, and the Sum value below, are passed along with the matching
            // properties to IsSameVal_OpenXmlSimpleType.
            var no = new BooleanValue(false);
            if (!IsSameVal_OpenXmlSimpleType(work.Function, answer.Function,
                    new EnumValue<S.DataConsolidateFunctionValues>(S.DataConsolidateFunctionValues.Sum))
                || !IsSameVal_OpenXmlSimpleType(work.LeftLabels, answer.LeftLabels, no)
                || !IsSameVal_OpenXmlSimpleType(work.TopLabels, answer.TopLabels, no)
                || !IsSameVal_OpenXmlSimpleType(work.StartLabels, answer.StartLabels, no)
                || !IsSameVal_OpenXmlSimpleType(work.Link, answer.Link, no)) return false;
            // Only sources on the sheets in sourceSheets are compared, or all sources when it is
            // null, so references to other sheets may differ freely.
            return ConsolidateSources(work, sourceSheets).SequenceEqual(ConsolidateSources(answer, sourceSheets));
        }

        private static IEnumerable<string> ConsolidateSources(S.DataConsolidate consolidate, List<string> sourceSheets)
        {
            var references = consolidate.DataReferences?.Elements<S.DataReference>() ?? Enumerable.Empty<S.DataReference>();
            // Each source becomes Sheet!REF with "$" removed and the text upper-cased, using the
            // named range when there is no ref, and the list is sorted. For example, sheet Q1 with
            // $a$1:$b$5 gives Q1!A1:B5.
            return references.Where(r => sourceSheets == null || sourceSheets.Contains(r.Sheet?.Value))
                .Select(r => r.Sheet?.Value + "!" + (r.Reference?.Value ?? r.Name?.Value ?? "").Replace("$", "").ToUpperInvariant())
                .OrderBy(s => s, StringComparer.Ordinal).ToList();
        }

        /// <summary>
        /// 名前のシートの address の入力規則が同じなら True。両方に無ければ True、片方だけなら False、
        /// シートが無ければ False。エラーメッセージの改行 (_x000a_) は無視する
        /// </summary>
        protected bool IsSameDataValidation(string sheetName, string address)
        {
            int workSheetIndex = WorkDocument.GetSheetIndex(sheetName);
            int answerSheetIndex = AnswerDocument.GetSheetIndex(sheetName);
            if (workSheetIndex < 0 || answerSheetIndex < 0) return false;
            var work = WorkDocument.GetDataValidation(workSheetIndex, address);
            var answer = AnswerDocument.GetDataValidation(answerSheetIndex, address);
            if (work == null || answer == null) return work == answer;
            // _x000a_ is the Open XML escape for a line feed, so removing it makes
            // "Line1_x000a_Line2" equal "Line1Line2". The two formulas go through
            // IsSameVal_OpenXmlLeafElement rather than NormalizeFormula.
            return IsSameVal_OpenXmlSimpleType(work.AllowBlank, answer.AllowBlank)
                && (work.Error?.Value ?? "").Replace("_x000a_", "") == (answer.Error?.Value ?? "").Replace("_x000a_", "")
                && IsSameVal_OpenXmlSimpleType(work.ErrorStyle, answer.ErrorStyle)
                && IsSameVal_OpenXmlSimpleType(work.ErrorTitle, answer.ErrorTitle)
                && IsSameVal_OpenXmlSimpleType(work.ImeMode, answer.ImeMode)
                && IsSameVal_OpenXmlSimpleType(work.Operator, answer.Operator)
                && IsSameVal_OpenXmlSimpleType(work.Prompt, answer.Prompt)
                && IsSameVal_OpenXmlSimpleType(work.PromptTitle, answer.PromptTitle)
                && IsSameVal_OpenXmlSimpleType(work.ShowDropDown, answer.ShowDropDown)
                && IsSameVal_OpenXmlSimpleType(work.ShowErrorMessage, answer.ShowErrorMessage)
                && IsSameVal_OpenXmlSimpleType(work.ShowInputMessage, answer.ShowInputMessage)
                && IsSameVal_OpenXmlSimpleType(work.Type, answer.Type)
                && IsSameVal_OpenXmlLeafElement(work.Formula1, answer.Formula1)
                && IsSameVal_OpenXmlLeafElement(work.Formula2, answer.Formula2);
        }

        /// <summary>
        /// セルのコメント (メモ) の文字列が同じなら True。解答は同じ名前のシート。先頭の「作成者名:」は除いて比べる。
        /// 両方に無ければ True
        /// </summary>
        protected bool IsSameComment(int workSheetIndex, int row, string columnLetter)
        {
            int answerSheetIndex = GetAnswerSheetIndex(workSheetIndex);
            if (WorkDocument.GetWorkSheet(workSheetIndex) == null || AnswerDocument.GetWorkSheet(answerSheetIndex) == null) return false;
            // The reference is built as the upper-cased letter followed by the row, so "c" and 4
            // give "C4", and it must match the comment's ref exactly.
            string reference = columnLetter.ToUpperInvariant() + row;
            string work = CommentText(WorkDocument, workSheetIndex, reference);
            string answer = CommentText(AnswerDocument, answerSheetIndex, reference);
            return work == answer;
        }

        private static string CommentText(SpreadsheetDocument document, int sheetIndex, string reference)
        {
            var comment = document.GetAllComments(sheetIndex).FirstOrDefault(c => c.Reference?.Value == reference);
            if (comment == null) return null;
            // Text runs are joined, skipping those inside phonetic runs, so reading guides
            // attached to the comment do not count.
            string text = string.Concat(comment.CommentText?.Descendants<S.Text>().Where(t => !(t.Parent is S.PhoneticRun)).Select(t => t.Text) ?? Enumerable.Empty<string>());
            var authors = document.GetWorkSheetPart(sheetIndex).WorksheetCommentsPart.Comments.Authors;
            // The author is found by the comment's authorId, using 0 when it is missing, in the
            // sheet's comments part.
            string author = authors?.Elements<S.Author>().ElementAtOrDefault((int)(comment.AuthorId?.Value ?? 0))?.Text;
            // Only a prefix made of the exact author name and a colon is removed, together with
            // any line breaks after it. For example, author Staff with text "Staff:\nCheck total"
            // gives "Check total".
            if (!string.IsNullOrEmpty(author) && text.StartsWith(author + ":", StringComparison.Ordinal))
            {
                text = text.Substring(author.Length + 1).TrimStart('\r', '\n');
            }
            return text;
        }

        /// <summary>名前のシートのウォッチ式のセル (順不同) が同じなら True。シートが無ければ False</summary>
        protected bool IsSameCellWathes(string sheetName)
        {
            var work = WorkDocument.GetWorkSheet(WorkDocument.GetSheetIndex(sheetName));
            var answer = AnswerDocument.GetWorkSheet(AnswerDocument.GetSheetIndex(sheetName));
            if (work == null || answer == null) return false;
            // Watched cells from every cellWatches block are sorted, so their order does not
            // matter but duplicates do.
            Func<S.Worksheet, IEnumerable<string>> watches = sheet => sheet.Elements<S.CellWatches>()
                .SelectMany(w => w.Elements<S.CellWatch>()).Select(w => w.CellReference?.Value)
                .OrderBy(r => r, StringComparer.Ordinal).ToList();
            return watches(work).SequenceEqual(watches(answer));
        }

        /// <summary>
        /// 名前のシートの「範囲の編集を許可」の範囲 (名前、範囲、パスワードの有無。順不同) が同じなら True。
        /// パスワードのハッシュは比べない。シートが無ければ False
        /// </summary>
        protected bool IsSameProtectedRanges(string sheetName)
        {
            var work = WorkDocument.GetWorkSheet(WorkDocument.GetSheetIndex(sheetName));
            var answer = AnswerDocument.GetWorkSheet(AnswerDocument.GetSheetIndex(sheetName));
            if (work == null || answer == null) return false;
            // Each range becomes name|sqref|whether a password or hash is set, and the list is
            // sorted before comparing.
            Func<S.Worksheet, IEnumerable<string>> ranges = sheet => sheet.Elements<S.ProtectedRanges>()
                .SelectMany(p => p.Elements<S.ProtectedRange>())
                .Select(r => r.Name?.Value + "|" + r.SequenceOfReferences?.InnerText + "|" + (r.Password != null || r.HashValue != null))
                .OrderBy(r => r, StringComparer.Ordinal).ToList();
            return ranges(work).SequenceEqual(ranges(answer));
        }

        /// <summary>
        /// シートの保護の設定 (許可する操作) が同じなら True。パスワードは有無だけを比べ、ハッシュ、ソルト、回数は比べない
        /// </summary>
        protected bool IsSameSheetProtection(S.SheetProtection work, S.SheetProtection answer)
        {
            if (work == null || answer == null) return work == answer;
            // Each protection flag is paired with a BooleanValue that is passed, with both sides'
            // values, to IsSameVal_OpenXmlSimpleType. Salt, spin count and algorithm are not in
            // the list and so are never compared.
            var flags = new (Func<S.SheetProtection, BooleanValue> Get, bool Default)[]
            {
                (p => p.Sheet, false), (p => p.Objects, false), (p => p.Scenarios, false),
                (p => p.FormatCells, true), (p => p.FormatColumns, true), (p => p.FormatRows, true),
                (p => p.InsertColumns, true), (p => p.InsertRows, true), (p => p.InsertHyperlinks, true),
                (p => p.DeleteColumns, true), (p => p.DeleteRows, true), (p => p.SelectLockedCells, false),
                (p => p.Sort, true), (p => p.AutoFilter, true), (p => p.PivotTables, true), (p => p.SelectUnlockedCells, false),
            };
            // A legacy password and a hash both count as having a password, so only whether one is
            // present is compared.
            return flags.All(f => IsSameVal_OpenXmlSimpleType(f.Get(work), f.Get(answer), new BooleanValue(f.Default)))
                && (work.Password != null || work.HashValue != null) == (answer.Password != null || answer.HashValue != null);
        }

        #endregion

        #region 要素の比較

        /// <summary>要素の名前、属性、子要素 (順に)、文字列が同じなら True。両方 Nothing なら True</summary>
        private static bool IsSameObjectTree(OpenXmlElement work, OpenXmlElement answer, string[] ignore, params string[] skip)
        {
            if (work == null || answer == null) return work == answer;
            // Names, attributes and children must all match. The ignore list is passed down the
            // recursion, so it applies at every depth.
            return work.LocalName == answer.LocalName
                && IsSameObjectAttributes(work, answer, ignore)
                && IsSameObjectChildren(work, answer, ignore, skip);
        }

        /// <summary>属性が同じなら True。名前空間つきの属性 (r:id、xr:uid など) と ignore の属性は除く。1/0 と true/false は同じとみなす</summary>
        private static bool IsSameObjectAttributes(OpenXmlElement work, OpenXmlElement answer, string[] ignore)
        {
            // Namespaced attributes are dropped entirely, so r:id and revision ids never take
            // part. The remaining values keep their case, and only exact true and false are
            // mapped, so val="1" equals val="true".
            Func<OpenXmlElement, IEnumerable<string>> attributes = element => element.GetAttributes()
                .Where(a => string.IsNullOrEmpty(a.NamespaceUri) && !ignore.Contains(a.LocalName))
                .Select(a => a.LocalName + "=" + (a.Value == "true" ? "1" : a.Value == "false" ? "0" : a.Value))
                .OrderBy(a => a, StringComparer.Ordinal).ToList();
            return attributes(work).SequenceEqual(attributes(answer));
        }

        /// <summary>子要素を順に組にして比べる。拡張 (extLst) と skip の要素は除く。子要素が無ければ文字列を比べる</summary>
        private static bool IsSameObjectChildren(OpenXmlElement work, OpenXmlElement answer, string[] ignore, params string[] skip)
        {
            // extLst children, and children named in skip, are removed at every level, since skip
            // is passed down with the recursion.
            Func<OpenXmlElement, List<OpenXmlElement>> children = element => element.ChildElements
                .Where(c => c.LocalName != "extLst" && !skip.Contains(c.LocalName)).ToList();
            var workChildren = children(work);
            var answerChildren = children(answer);
            if (workChildren.Count != answerChildren.Count) return false;
            // Text is compared only when the work element has no child elements at all. For
            // example, <v>12</v> against <v>13</v> fails here.
            if (workChildren.Count == 0 && !work.HasChildren && work.InnerText != answer.InnerText) return false;
            for (int i = 0; i < workChildren.Count; i++)
            {
                // Children pair by position after filtering, so the same children in another order
                // differ.
                if (!IsSameObjectTree(workChildren[i], answerChildren[i], ignore, skip)) return false;
            }
            return true;
        }

        #endregion
    }
}
