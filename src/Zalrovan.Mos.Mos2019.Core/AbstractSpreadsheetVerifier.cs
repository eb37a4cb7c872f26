/*
 * Base for grading Excel tasks. Open loads the candidate's workbook and the model answer as
 * SpreadsheetDocument objects. Close disposes both, together with the ClosedXML workbook that
 * WorkOfficeDocument opens only on first use. Subclasses compare the two through the helpers here,
 * and the single-index helpers map a candidate sheet to the answer sheet of the same name, falling
 * back to the same index. AbstractVerifier.Verify calls Open and Close around the grading step, so
 * the documents are only valid while VerifyInner and VerifyRealInner run.
 */
using ClosedXML.Excel;
using System.Linq;
using DocumentFormat.OpenXml;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// Excel ブックの採点クラスの基底。受験者のブック (WorkDocument) と模範解答 (AnswerDocument) を比べる。
    /// 比較の補助メソッドは部分クラスの別ファイルにある。
    /// </summary>
    public abstract partial class AbstractSpreadsheetVerifier : AbstractVerifier
    {
        /// <summary>
        /// シートインデックスの扱い。インデックスを 2 つ受け取るメソッドでは、どの値でも受験者側と解答側の
        /// それぞれのインデックスとして使う。1 つだけ受け取るメソッドでは、それを受験者側のインデックスとし、
        /// 解答側は同じ名前のシート (無ければ同じインデックス) を使う。
        /// </summary>
        public enum SheetIndexType
        {
            Separate,
            Same,
            Work,
            Answer,
            Index,
            Target,
            RealSheetIndex,
            FirstPriorityWork,
        }

        /// <summary>
        /// Null until WorkOfficeDocument is first read, so a verifier that never uses it never
        /// opens the file through ClosedXML; Close disposes it and resets it to null.
        /// </summary>
        private XLWorkbook _workOfficeDocument;

        /// <summary>受験者のブック</summary>
        protected SpreadsheetDocument WorkDocument { get; private set; }

        /// <summary>模範解答のブック</summary>
        protected SpreadsheetDocument AnswerDocument { get; private set; }

        /// <summary>受験者のブックを ClosedXML で開いたもの (初回参照時に開く)</summary>
        protected XLWorkbook WorkOfficeDocument
        {
            get
            {
                if (_workOfficeDocument == null) _workOfficeDocument = new XLWorkbook(WorkFile.FullName);
                return _workOfficeDocument;
            }
        }

        /// <summary>Excel を操作するマネージャ (練習時の Excel の状態 LastStatus を持つ)</summary>
        protected Excel16Manager WorkOfficeManager
        {
            get { return Excel16Manager.Instance; }
        }

        protected override void Open()
        {
            WorkDocument = new SpreadsheetDocument(WorkFile.FullName);
            AnswerDocument = new SpreadsheetDocument(AnswerFile.FullName);
        }

        protected override void Close()
        {
            // Each document is disposed only if it was created, because Open can throw after the
            // work file opens but before the answer file does, and Close still runs from Verify's
            // finally block.
            if (WorkDocument != null) WorkDocument.Dispose();
            if (AnswerDocument != null) AnswerDocument.Dispose();
            if (_workOfficeDocument != null) _workOfficeDocument.Dispose();
            // Resetting the fields lets a later Verify call on the same object open fresh
            // documents, and lets WorkOfficeDocument create a new ClosedXML workbook.
            WorkDocument = null;
            AnswerDocument = null;
            _workOfficeDocument = null;
        }

        /// <summary>1 つのインデックスを受け取るメソッドで使う解答側のインデックス</summary>
        protected int GetAnswerSheetIndex(int workSheetIndex)
        {
            // Example: if candidate sheet 2 is named "Sales" and the answer has "Sales" at index
            // 3, the result is 3. If the answer has no "Sales", the result is 2. If no name comes
            // back for the candidate index (null), the result is -1.
            string name = WorkDocument.GetSheetName(workSheetIndex);
            if (name == null) return -1;
            int index = AnswerDocument.GetSheetIndex(name);
            return index >= 0 ? index : workSheetIndex;
        }

        /// <summary>片方にだけ存在するとき True (両方あるとき、両方ないときは False)</summary>
        protected bool IsExistEither<T>(T work, T answer) where T : class
        {
            // Exclusive-or of the two null tests: true for (x, null) or (null, x), false for two
            // objects or for two nulls.
            return (work == null) != (answer == null);
        }

        /// <summary>
        /// 属性値が同じなら True。両方ないときは True、片方だけのときは False。
        /// defaultValue を渡すと、ない側をその値として比べる。引数の順序は問わない。
        /// </summary>
        protected bool IsSameVal_OpenXmlSimpleType<T>(T work, T answer, T defaultValue = null) where T : OpenXmlSimpleType
        {
            // The default is substituted before the null checks. With defaultValue "0", an absent
            // work value and an answer of "0" compare equal, while without a default they would
            // differ.
            if (work == null) work = defaultValue;
            if (answer == null) answer = defaultValue;
            if (work == null && answer == null) return true;
            if (work == null || answer == null) return false;
            // Compares the text forms of the two values, so they are equal only when written
            // identically.
            return work.InnerText == answer.InnerText;
        }

        /// <summary>子要素の値 (属性と文字列) が同じなら True。両方ないときは True、片方だけのときは False</summary>
        protected bool IsSameVal_OpenXmlLeafElement(OpenXmlElement work, OpenXmlElement answer)
        {
            if (work == null && answer == null) return true;
            if (work == null || answer == null) return false;
            // Attributes are reduced to sorted "name=value" strings, so attribute order does not
            // matter; only LocalName is used, so namespace prefixes play no part.
            var workAttributes = work.GetAttributes().Select(a => a.LocalName + "=" + a.Value).OrderBy(a => a);
            var answerAttributes = answer.GetAttributes().Select(a => a.LocalName + "=" + a.Value).OrderBy(a => a);
            return work.InnerText == answer.InnerText && workAttributes.SequenceEqual(answerAttributes);
        }
    }
}
