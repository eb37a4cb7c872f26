/*
 * Opens an .xlsx through the Open XML SDK without write access and turns sheet indexes into parts
 * for the getters in the partial class. Indexes are positions in the workbook's sheets list, so
 * chart sheets also take an index. GetSheetPart is where an index becomes a part, and an index out
 * of range (including -1 from GetSheetIndex) gives null. Column letters convert both ways in base
 * 26 with no zero digit. The wrapper owns the open package and releases it in Dispose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using S = DocumentFormat.OpenXml.Spreadsheet;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// Open XML のブック (読み取り専用) を採点用に引くラッパー。シートインデックスは &lt;sheets&gt; の中の
    /// 0 始まりの位置 (グラフシートも数える)、行と列は 1 始まり。無いシート (-1) や部品には Nothing か空を返す。
    /// 取得メソッドは部分クラスの別ファイルにもある。
    /// </summary>
    public partial class SpreadsheetDocument : IDisposable
    {
        public SpreadsheetDocument(string path)
        {
            // isEditable is false, so nothing in this class writes back to the file. The package
            // stays open until Dispose.
            Document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(path, false);
        }

        /// <summary>元の Open XML のブック</summary>
        public DocumentFormat.OpenXml.Packaging.SpreadsheetDocument Document { get; }

        public void Dispose()
        {
            Document.Dispose();
        }

        /// <summary>"A" → 1、"AA" → 27</summary>
        public static int GetColumnNumberFromLetter(string letter)
        {
            int number = 0;
            // Each letter is a digit from 1 to 26. For "AB": 0*26+1 = 1, then 1*26+2 = 28. An
            // empty string gives 0.
            foreach (char c in letter.Trim().ToUpperInvariant())
            {
                number = number * 26 + (c - 'A' + 1);
            }
            return number;
        }

        /// <summary>1 → "A"、27 → "AA"</summary>
        public static string GetColumnLetterFromNumber(int number)
        {
            string letter = "";
            while (number > 0)
            {
                // Subtracting 1 before the remainder and the division lets 26 map to "Z" without a
                // zero digit. For 28: rest 1 gives "B" and number becomes 1; then rest 0 gives
                // "A", so the result is "AB". Zero or a negative number gives "".
                int rest = (number - 1) % 26;
                letter = (char)('A' + rest) + letter;
                number = (number - 1) / 26;
            }
            return letter;
        }

        public List<S.Sheet> GetSheets()
        {
            var sheets = Document.WorkbookPart?.Workbook?.Sheets;
            return sheets == null ? new List<S.Sheet>() : sheets.Elements<S.Sheet>().ToList();
        }

        public List<string> GetSheetNames()
        {
            return GetSheets().Select(s => s.Name?.Value).ToList();
        }

        /// <summary>名前が一致するシートの位置。無ければ -1</summary>
        public int GetSheetIndex(string sheetName)
        {
            // IndexOf compares names exactly and returns -1 when there is no match. The other
            // getters treat -1 as "no sheet".
            return GetSheetNames().IndexOf(sheetName);
        }

        /// <summary>位置のシート名。無ければ Nothing</summary>
        public string GetSheetName(int sheetIndex)
        {
            var names = GetSheetNames();
            return sheetIndex >= 0 && sheetIndex < names.Count ? names[sheetIndex] : null;
        }

        /// <summary>シートの部品 (ワークシートかグラフシート)。無ければ Nothing</summary>
        public OpenXmlPart GetSheetPart(int sheetIndex)
        {
            var sheets = GetSheets();
            // A sheet entry without an r:id gives null instead of a failed lookup.
            if (sheetIndex < 0 || sheetIndex >= sheets.Count || sheets[sheetIndex].Id == null) return null;
            return Document.WorkbookPart.GetPartById(sheets[sheetIndex].Id.Value);
        }

        public WorksheetPart GetWorkSheetPart(int sheetIndex)
        {
            // A chart sheet gives null here.
            return GetSheetPart(sheetIndex) as WorksheetPart;
        }

        public S.Worksheet GetWorkSheet(int sheetIndex)
        {
            return GetWorkSheetPart(sheetIndex)?.Worksheet;
        }

        /// <summary>最初のグラフシート。無ければ Nothing</summary>
        public S.Sheet GetGraphSheet()
        {
            var sheets = GetSheets();
            // Each sheet's part is resolved in order, and the first chart sheet found is returned.
            for (int i = 0; i < sheets.Count; i++)
            {
                if (GetSheetPart(i) is ChartsheetPart) return sheets[i];
            }
            return null;
        }

        /// <summary>シートの名前定義とブック全体の名前定義</summary>
        public IEnumerable<S.DefinedName> GetDefinedNames(int sheetIndex)
        {
            var names = Document.WorkbookPart?.Workbook?.DefinedNames;
            if (names == null) return Enumerable.Empty<S.DefinedName>();
            return names.Elements<S.DefinedName>()
                .Where(n => n.LocalSheetId == null || n.LocalSheetId.Value == sheetIndex).ToList();
        }
    }
}
