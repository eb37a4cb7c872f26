/*
 * Reads the objects placed on one sheet of the workbook: charts, pivot tables, slicers, timelines,
 * data validations, protection, calculation settings and comments. Each lookup turns a sheet index
 * into a part through GetSheetPart or GetWorkSheetPart, then follows relationship ids from that
 * part to its child parts. The chart getters build on one another (GetChartParts, then GetCharts,
 * then GetPlotAreas, then lists per chart type), so every chart list keeps the drawing's anchor
 * order. When a sheet, part or element is absent, these getters return null or an empty list, and
 * each call reads the tree again into a new list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using C = DocumentFormat.OpenXml.Drawing.Charts;
using S = DocumentFormat.OpenXml.Spreadsheet;
using X14 = DocumentFormat.OpenXml.Office2010.Excel;
using X15 = DocumentFormat.OpenXml.Office2013.Excel;
using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// グラフ、ピボットテーブル、スライサー、タイムライン、入力規則、保護、コメントなど、シート上のオブジェクトの取得。
    /// グラフはワークシートでもグラフシートでも同じように引ける。
    /// </summary>
    public partial class SpreadsheetDocument
    {
        /// <summary>グラフのスタイル ID が設定されていないときの値 (Excel 2013 以降の既定のスタイル)</summary>
        private const string DefaultChartStyleId = "201";

        /// <summary>シート (ワークシートかグラフシート) の描画部品。無ければ Nothing</summary>
        private DrawingsPart GetDrawingsPart(int sheetIndex)
        {
            // GetSheetPart returns either a WorksheetPart or a ChartsheetPart, and either can own
            // a DrawingsPart, so both casts are tried. Any other part type, or null, gives null.
            var part = GetSheetPart(sheetIndex);
            return (part as WorksheetPart)?.DrawingsPart ?? (part as ChartsheetPart)?.DrawingsPart;
        }

        /// <summary>シート上のグラフの部品。描画のアンカーの順 (文書の順)</summary>
        public IEnumerable<ChartPart> GetChartParts(int sheetIndex)
        {
            var drawings = GetDrawingsPart(sheetIndex);
            // A chart sheet's drawing is read through the same WorksheetDrawing root, so charts on
            // chart sheets come through this same path.
            if (drawings?.WorksheetDrawing == null) return new List<ChartPart>();
            // Descendants is used instead of Elements, so chart references nested inside group
            // shapes are found too. A reference with no id, or one whose target is not a
            // ChartPart, is dropped.
            return drawings.WorksheetDrawing.Descendants<C.ChartReference>()
                .Where(r => r.Id != null)
                .Select(r => drawings.GetPartById(r.Id.Value) as ChartPart)
                .Where(p => p != null).ToList();
        }

        /// <summary>
        /// グラフのスタイル ID (グラフスタイル部品の cs:chartStyle/@id)。部品が無いときは既定値 "201"。
        /// グラフの部品が Nothing なら Nothing
        /// </summary>
        public string GetChartStyleId(ChartPart chartPart)
        {
            // Null input gives null, but a chart with no style part gives "201", so a caller can
            // tell "no chart" apart from "default style".
            if (chartPart == null) return null;
            // Only the first chart style part is read.
            var style = chartPart.ChartStyleParts.FirstOrDefault()?.ChartStyle;
            // The numeric id becomes a string so it compares directly with DefaultChartStyleId. If
            // a style part exists but has no id, the result also falls back to "201".
            return style?.Id != null ? style.Id.Value.ToString() : DefaultChartStyleId;
        }

        /// <summary>シート上のグラフ (c:chart)。グラフシートも含む</summary>
        public List<C.Chart> GetCharts(int sheetIndex)
        {
            // A part with no ChartSpace or no c:chart child is skipped. Because of that, an index
            // into this list may not match the same index in GetChartParts.
            return GetChartParts(sheetIndex).Select(p => p.ChartSpace?.GetFirstChild<C.Chart>())
                .Where(c => c != null).ToList();
        }

        /// <summary>シート上のグラフのプロットエリア。無ければ空</summary>
        public List<C.PlotArea> GetPlotAreas(int sheetIndex)
        {
            // Each chart contributes at most one plot area.
            return GetCharts(sheetIndex).Select(c => c.PlotArea).Where(p => p != null).ToList();
        }

        /// <summary>シート上のグラフの項目軸</summary>
        public IEnumerable<C.CategoryAxis> GetCategoryAxises(int sheetIndex)
        {
            // SelectMany flattens the axes of all charts on the sheet in chart order. Two charts
            // with one category axis each give two items, and the first chart's axis comes first.
            // Only direct children of plotArea are read.
            return GetPlotAreas(sheetIndex).SelectMany(p => p.Elements<C.CategoryAxis>()).ToList();
        }

        /// <summary>シート上のグラフの数値軸 (すべて)</summary>
        public IEnumerable<C.ValueAxis> GetValueAxis(int sheetIndex)
        {
            // Date axes and series axes are separate element types, so they are not returned here.
            return GetPlotAreas(sheetIndex).SelectMany(p => p.Elements<C.ValueAxis>()).ToList();
        }

        /// <summary>シート上のグラフの棒グラフ (縦棒も含む)</summary>
        public IEnumerable<C.BarChart> GetBarCharts(int sheetIndex)
        {
            // c:barChart covers both horizontal and vertical bars. 3-D bar charts use a different
            // element and are not included.
            return GetPlotAreas(sheetIndex).SelectMany(p => p.Elements<C.BarChart>()).ToList();
        }

        /// <summary>シート上のグラフの折れ線グラフ</summary>
        public IEnumerable<C.LineChart> GetLineCharts(int sheetIndex)
        {
            // 3-D line charts use a different element and are not included.
            return GetPlotAreas(sheetIndex).SelectMany(p => p.Elements<C.LineChart>()).ToList();
        }

        /// <summary>シート上のグラフのドーナツグラフ</summary>
        public IEnumerable<C.DoughnutChart> GetDoughnutCharts(int sheetIndex)
        {
            return GetPlotAreas(sheetIndex).SelectMany(p => p.Elements<C.DoughnutChart>()).ToList();
        }

        /// <summary>
        /// シートの描画の 2 セル アンカー。includeShapes が False のときはグラフ (graphicFrame) を持つものだけ
        /// </summary>
        public IEnumerable<Xdr.TwoCellAnchor> GetTwoCellAncor(int sheetIndex, bool includeShapes)
        {
            // Only top-level anchors are read. One-cell and absolute anchors are a different
            // element type and are left out.
            var drawing = GetDrawingsPart(sheetIndex)?.WorksheetDrawing;
            if (drawing == null) return new List<Xdr.TwoCellAnchor>();
            // With includeShapes false, an anchor is kept only when its direct child is a
            // graphicFrame. The filter does not look at what the frame holds, and a frame inside a
            // group shape is not counted.
            return drawing.Elements<Xdr.TwoCellAnchor>()
                .Where(a => includeShapes || a.GetFirstChild<Xdr.GraphicFrame>() != null).ToList();
        }

        /// <summary>シートのピボットテーブルの部品。シート上の位置 (左上のセルの行、列) の順。無ければ空</summary>
        public IEnumerable<PivotTablePart> GetPivotTableParts(int sheetIndex)
        {
            // Chart sheets cannot hold pivot tables, so the cast gives null for them and an empty
            // list follows.
            var part = GetWorkSheetPart(sheetIndex);
            if (part == null) return new List<PivotTablePart>();
            // Relationship order is not position order, so parts are sorted by top-left row, then
            // column. For example, tables at D3 and A10 sort as D3 (row 3) before A10 (row 10).
            return part.PivotTableParts
                .OrderBy(p => PivotTopLeft(p).Item1).ThenBy(p => PivotTopLeft(p).Item2).ToList();
        }

        /// <summary>
        /// Parses the top-left cell of the pivot location into (row, column). Example: "$B$5:$F$20"
        /// gives "B5", letters "B", row 5, column 2, so the result is (5, 2).
        /// </summary>
        private static Tuple<int, int> PivotTopLeft(PivotTablePart part)
        {
            // A missing location becomes "". That gives empty letters, a failed parse and column
            // 0, so the result is (0, 0) and the table sorts first.
            string reference = part.PivotTableDefinition?.Location?.Reference?.Value ?? "";
            string cell = reference.Split(':')[0].Replace("$", "");
            string letters = new string(cell.TakeWhile(char.IsLetter).ToArray());
            // TryParse leaves row at 0 when the digits are missing or malformed.
            int.TryParse(cell.Substring(letters.Length), out int row);
            return Tuple.Create(row, GetColumnNumberFromLetter(letters));
        }

        /// <summary>シートの n 番目 (0 始まり) のピボットテーブルの定義。無ければ Nothing</summary>
        public S.PivotTableDefinition GetPivotTableDefinition(int sheetIndex, int pivotIndex)
        {
            // The index follows the position order from GetPivotTableParts. ElementAtOrDefault
            // gives null for a negative or too-large index.
            return GetPivotTableParts(sheetIndex).ElementAtOrDefault(pivotIndex)?.PivotTableDefinition;
        }

        /// <summary>シートの n 番目 (0 始まり) のピボットテーブルのキャッシュの定義。無ければ Nothing</summary>
        public S.PivotCacheDefinition GetPivotCacheDefinition(int sheetIndex, int pivotIndex)
        {
            // The cache is reached through this pivot table part's own relationship, not through
            // the workbook's cache list.
            return GetPivotTableParts(sheetIndex).ElementAtOrDefault(pivotIndex)?
                .PivotTableCacheDefinitionPart?.PivotCacheDefinition;
        }

        /// <summary>
        /// シートのスライサー。シートの拡張にあるスライサー一覧 (ピボットテーブル用の x14、テーブル用の x15) の順。無ければ空
        /// </summary>
        public IEnumerable<X14.Slicer> GetSlicers(int sheetIndex)
        {
            var part = GetWorkSheetPart(sheetIndex);
            if (part?.Worksheet == null) return new List<X14.Slicer>();
            const string relationships = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
            // Elements are matched by local name "slicer" in any namespace, so both the x14 and
            // x15 slicer lists inside the extension list are found. The r:id attribute is read by
            // its local name and the relationships namespace.
            return part.Worksheet.Descendants().Where(e => e.LocalName == "slicer")
                .Select(e => e.GetAttributes().FirstOrDefault(a => a.LocalName == "id" && a.NamespaceUri == relationships).Value)
                .Where(id => id != null)
                .Select(id => part.GetPartById(id) as SlicersPart)
                .Where(p => p?.Slicers != null)
                .SelectMany(p => p.Slicers.Elements<X14.Slicer>()).ToList();
        }

        /// <summary>スライサーが使うスライサー キャッシュの定義 (名前が slicer.Cache のもの)。無ければ Nothing</summary>
        public X14.SlicerCacheDefinition GetSlicerCacheDefinition(X14.Slicer slicer)
        {
            // The result is null for a null slicer, a slicer with no cache name, or a workbook
            // with no workbook part.
            if (slicer?.Cache == null || Document.WorkbookPart == null) return null;
            // The name match is exact and case-sensitive, and the first matching part wins. Parts
            // without a definition are skipped through the null-conditional.
            return Document.WorkbookPart.SlicerCacheParts.Select(p => p.SlicerCacheDefinition)
                .FirstOrDefault(d => d?.Name?.Value == slicer.Cache.Value);
        }

        /// <summary>シートの n 番目 (0 始まり、シートの拡張にある参照の順) のタイムライン部品のタイムライン。無ければ空</summary>
        public IEnumerable<X15.Timeline> GetTimelines(int sheetIndex, int partIndex)
        {
            var part = GetWorkSheetPart(sheetIndex);
            // partIndex picks one timeline part among the references in document order. That part
            // may contain several timelines, and all of them are returned. A chart sheet or a
            // missing sheet leaves timelinePart null.
            var timelinePart = part?.Worksheet?.Descendants<X15.TimelineReference>()
                .Where(r => r.Id != null)
                .Select(r => part.GetPartById(r.Id.Value) as TimeLinePart)
                .Where(p => p != null).ElementAtOrDefault(partIndex);
            if (timelinePart?.Timelines == null) return new List<X15.Timeline>();
            return timelinePart.Timelines.Elements<X15.Timeline>().ToList();
        }

        /// <summary>
        /// 範囲 (sqref) が address と一致する入力規則。sqref が複数の範囲のときは、そのどれかが一致するもの。無ければ Nothing
        /// </summary>
        public S.DataValidation GetDataValidation(int sheetIndex, string address)
        {
            var validations = GetWorkSheet(sheetIndex)?.GetFirstChild<S.DataValidations>();
            if (validations == null || address == null) return null;
            return validations.Elements<S.DataValidation>().FirstOrDefault(v =>
            {
                // sqref is a space-separated list such as "A1:A10 C1". The address "C1" matches
                // through the split, but "A5" does not, because containment inside a range is not
                // checked. Matching is exact, so "$C$1" does not equal "C1". The first rule that
                // matches wins.
                string sqref = v.SequenceOfReferences?.InnerText ?? "";
                return sqref == address || sqref.Split(' ').Contains(address);
            });
        }

        /// <summary>ワークシートの保護。保護されていなければ Nothing</summary>
        public S.SheetProtection GetSheetProtection(int sheetIndex)
        {
            // Only the presence of the element is checked. Its attribute values are left for the
            // caller to read.
            return GetWorkSheet(sheetIndex)?.GetFirstChild<S.SheetProtection>();
        }

        /// <summary>ブックの保護。無ければ Nothing</summary>
        public S.WorkbookProtection GetWorkbookProtection()
        {
            return Document.WorkbookPart?.Workbook?.WorkbookProtection;
        }

        /// <summary>ブックの計算方法の設定 (calcPr)。無ければ Nothing</summary>
        public S.CalculationProperties GetCalculationProperties()
        {
            return Document.WorkbookPart?.Workbook?.CalculationProperties;
        }

        /// <summary>シートのコメント (メモ) すべて。無ければ空の配列</summary>
        public S.Comment[] GetAllComments(int sheetIndex)
        {
            // Only the comments part for notes is read. Threaded comments live in a separate part
            // and are not included.
            var list = GetWorkSheetPart(sheetIndex)?.WorksheetCommentsPart?.Comments?.CommentList;
            return list == null ? new S.Comment[0] : list.Elements<S.Comment>().ToArray();
        }
    }
}
