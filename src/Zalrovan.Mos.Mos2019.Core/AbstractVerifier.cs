/*
 * Template for grading one task. Verify opens the files, runs the mode-specific check, requires
 * the mistake check to pass as well, and closes the files in finally. Any exception in these steps
 * is logged as a warning with the concrete verifier's type name and yields false instead of
 * propagating.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// 課題の採点クラスの基底。Verify() が練習なら VerifyInner、模擬試験なら VerifyRealInner を実行し、
    /// 続けて VerifyInnerMistake で誤操作がないかを確認する。採点中の例外は記録して × とする。
    /// </summary>
    public abstract class AbstractVerifier
    {
        /// <summary>採点する課題</summary>
        public TaskRow TaskRow { get; set; }

        /// <summary>模範解答のファイル</summary>
        public FileInfo AnswerFile { get; set; }

        /// <summary>受験者が操作したファイル</summary>
        public FileInfo WorkFile { get; set; }

        /// <summary>練習か模擬試験か</summary>
        public TestMode Mode { get; set; }

        public bool Verify()
        {
            try
            {
                Open();
                // In TestMode.Real, VerifyRealInner runs, which by default just calls VerifyInner;
                // every other mode calls VerifyInner directly.
                bool result = Mode == TestMode.Real ? VerifyRealInner() : VerifyInner();
                // The && short-circuits, so VerifyInnerMistake runs only when the main check has
                // passed.
                return result && VerifyInnerMistake();
            }
            catch (Exception ex)
            {
                LogUtility.WriteException(ex, TraceEventType.Warning, "採点中の例外 " + GetType().FullName);
                return false;
            }
            finally
            {
                Close();
            }
        }

        /// <summary>採点前に受験者と解答のファイルを開く</summary>
        protected virtual void Open() { }

        /// <summary>採点後に開いたファイルを閉じる</summary>
        protected virtual void Close() { }

        protected abstract bool VerifyInner();

        /// <summary>実地問題と模擬問題に使用するロジックが異なる場合にオーバーライドする</summary>
        protected virtual bool VerifyRealInner()
        {
            return VerifyInner();
        }

        /// <summary>誤操作がなければ True</summary>
        protected virtual bool VerifyInnerMistake()
        {
            return true;
        }
    }
}
