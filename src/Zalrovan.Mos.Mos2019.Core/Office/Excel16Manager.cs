/*
 * Drives one shared Excel instance through late-bound COM. Open creates Excel on first use, opens
 * a workbook and shows the window. SaveAndClose saves that workbook, records its macro names and
 * Excel's custom lists into a new Excel15Status, closes it and keeps the status as LastStatus.
 * Quit closes any open workbook without saving and ends Excel, clearing both references. Only one
 * workbook is tracked, so a second Open replaces the reference to the first.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// Excel を CreateObject("Excel.Application") で遅延バインディングして操作する。
    /// 受験者のブックを開き、保存して閉じるときに Excel の状態 (LastStatus) を取っておく。
    /// </summary>
    public class Excel16Manager : AbstractOfficeManager
    {
        private const string ProgId = "Excel.Application";

        private dynamic _application;
        private dynamic _workbook;

        /// <summary>
        /// Process-wide singleton, so the verifiers and OfficeManagerFactory.Quit all share the
        /// same Excel instance and LastStatus.
        /// </summary>
        public static Excel16Manager Instance { get; } = new Excel16Manager();

        /// <summary>直近に保存して閉じたブックの Excel の状態</summary>
        public Excel15Status LastStatus { get; private set; } = new Excel15Status();

        public override bool IsInstalledApplication()
        {
            try
            {
                // Availability is tested by actually creating the COM object; on success the
                // instance is kept for later use.
                GetApplication();
                return true;
            }
            catch (Exception ex)
            {
                LogUtility.WriteException(ex, TraceEventType.Warning, "Excel を起動できない");
                return false;
            }
        }

        private dynamic GetApplication()
        {
            // Created once and reused until Quit clears it; CreateObject throws if the ProgID
            // cannot be created.
            if (_application == null) _application = Interaction.CreateObject(ProgId);
            return _application;
        }

        /// <summary>ブックを開いて Excel を表示する</summary>
        public void Open(FileInfo file)
        {
            dynamic application = GetApplication();
            _workbook = application.Workbooks.Open(file.FullName);
            application.Visible = true;
        }

        /// <summary>開いているブックを保存して閉じ、そのときの Excel の状態を LastStatus に取る</summary>
        public Excel15Status SaveAndClose()
        {
            // With no open workbook, nothing is saved and the previous status is returned
            // unchanged.
            if (_workbook == null) return LastStatus;
            _workbook.Save();
            var status = new Excel15Status();
            status.WorkBookMacroNames.AddRange(GetMacroNames(_workbook));
            dynamic application = GetApplication();
            // Excel's custom list indices are 1-based and run from 1 through CustomListCount.
            for (int i = 1; i <= application.CustomListCount; i++)
            {
                // Each list's contents come back as a COM array whose items are converted to
                // strings, giving one inner list per custom list.
                status.CustomList.Add(((System.Collections.IEnumerable)application.GetCustomListContents(i)).Cast<object>().Select(o => o.ToString()).ToList());
            }
            // SaveChanges is false because Save already ran above; the reference is cleared so a
            // later SaveAndClose returns LastStatus.
            _workbook.Close(false);
            _workbook = null;
            LastStatus = status;
            return status;
        }

        /// <summary>VBA プロジェクトの標準モジュールにあるマクロ (Sub) の名前</summary>
        private static IEnumerable<string> GetMacroNames(dynamic workbook)
        {
            var names = new List<string>();
            if (!workbook.HasVBProject) return names;
            dynamic components = workbook.VBProject.VBComponents;
            // VBComponents is 1-based. Every component's code module is read, and empty modules
            // are skipped before their lines are requested.
            for (int i = 1; i <= components.Count; i++)
            {
                dynamic module = components.Item(i).CodeModule;
                int count = module.CountOfLines;
                if (count == 0) continue;
                string code = module.Lines(1, count);
                // Matches, case-insensitively, lines that start with Sub or Public Sub followed by
                // a name and an opening parenthesis. "Public Sub Total()" gives Total; "Private
                // Sub X()" and Function lines do not match.
                foreach (Match match in Regex.Matches(code, @"^\s*(?:Public\s+)?Sub\s+([^\s(]+)\s*\(", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                {
                    names.Add(match.Groups[1].Value);
                }
            }
            return names;
        }

        public override void Quit()
        {
            if (_application == null) return;
            // The finally clears both references even if closing or quitting throws, so the next
            // use creates a new Excel instance.
            try
            {
                if (_workbook != null) _workbook.Close(false);
                _application.Quit();
            }
            finally
            {
                _workbook = null;
                _application = null;
            }
        }

        /// <summary>ブックを閉じたときの Excel の状態</summary>
        public class Excel15Status
        {
            /// <summary>ブックのマクロの名前</summary>
            public List<string> WorkBookMacroNames { get; } = new List<string>();

            /// <summary>Excel のユーザー設定リスト</summary>
            public List<List<string>> CustomList { get; } = new List<List<string>>();

            // 以下は動作中の Excel でしか分からない採点結果。このプログラムでは誰も設定しない。
            public static bool ExcelEx1_6_4Result { get; set; }
            public static bool ExcelEx2_5_4Result { get; set; }
            public static bool ExcelEx3_1_2Result { get; set; }
            public static bool ExcelEx4_4_2Result { get; set; }
            public static bool ExcelEx5_5_2Result { get; set; }
        }
    }
}
