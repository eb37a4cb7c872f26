// Excel の代役 (スタンドイン)。Excel そのもの (ホストアプリケーション) は作り直さない。
// Core が CreateObject("Excel.Application") で遅延バインディングして呼ぶメンバーだけを持ち、
// 画面は出さずにブックのファイルを扱う。マクロ名はブックの VBA プロジェクトを EPPlus で読み、
// ユーザー設定リストはこの代役の保存ファイル (CustomListsFile) から読む。
// 動作中の Excel でしか分からないこと (Excel15Status.ExcelEx*Result) は扱わない。
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using OfficeOpenXml;

namespace ExcelStandIn
{
    [ProgId("Excel.Application"), ComVisible(true)]
    public class ExcelApplication
    {
        /// <summary>ユーザー設定リストの保存ファイル: 1 行が 1 リストで、項目はカンマ区切り</summary>
        public static string CustomListsFile
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ExcelStandIn", "CustomLists.txt"); }
        }

        public Workbooks Workbooks { get; } = new Workbooks();

        public bool Visible { get; set; }

        public int CustomListCount
        {
            get { return ReadCustomLists().Count; }
        }

        /// <summary>1 始まりの番号のユーザー設定リスト</summary>
        public object[] GetCustomListContents(int listNum)
        {
            return ReadCustomLists()[listNum - 1].Cast<object>().ToArray();
        }

        private static List<string[]> ReadCustomLists()
        {
            if (!File.Exists(CustomListsFile)) return new List<string[]>();
            return File.ReadAllLines(CustomListsFile).Where(l => l.Trim() != "").Select(l => l.Split(',').Select(s => s.Trim()).ToArray()).ToList();
        }

        public void Quit()
        {
            foreach (var workbook in Workbooks.Opened.ToList()) workbook.Close(false);
        }
    }

    public class Workbooks
    {
        internal List<Workbook> Opened { get; } = new List<Workbook>();

        /// <summary>
        /// A missing file throws FileNotFoundException here, whereas Excel reached through COM
        /// reports a failed Open as a COMException.
        /// </summary>
        public Workbook Open(string filename)
        {
            if (!File.Exists(filename)) throw new FileNotFoundException(filename);
            var workbook = new Workbook(this, filename);
            Opened.Add(workbook);
            return workbook;
        }
    }

    public class Workbook
    {
        private readonly Workbooks _owner;

        internal Workbook(Workbooks owner, string fullName)
        {
            _owner = owner;
            FullName = fullName;
        }

        public string FullName { get; }

        /// <summary>代役はブックを編集しないので、保存はファイルに書かれている内容のまま</summary>
        public void Save()
        {
        }

        /// <summary>
        /// saveChanges is ignored and nothing is written, whereas Excel saves the book first when
        /// it is true.
        /// </summary>
        public void Close(bool saveChanges)
        {
            _owner.Opened.Remove(this);
        }

        public bool HasVBProject
        {
            get { return VBProject.VBComponents.Count > 0; }
        }

        /// <summary>
        /// This stub reads the project without any check, whereas Excel refuses VBProject access
        /// unless trust in access to the VBA project object model is turned on.
        /// </summary>
        public VBProject VBProject
        {
            get { return new VBProject(FullName); }
        }
    }

    /// <summary>ブックの VBA プロジェクト (EPPlus で読む)</summary>
    public class VBProject
    {
        public VBProject(string fullName)
        {
            using (var package = new ExcelPackage(new FileInfo(fullName)))
            {
                var project = package.Workbook.VbaProject;
                VBComponents = new VBComponents(project == null ? new List<VBComponent>() : project.Modules.Select(m => new VBComponent(m.Name, m.Code ?? "")).ToList());
            }
        }

        public VBComponents VBComponents { get; }
    }

    public class VBComponents
    {
        private readonly List<VBComponent> _items;

        internal VBComponents(List<VBComponent> items)
        {
            _items = items;
        }

        public int Count
        {
            get { return _items.Count; }
        }

        /// <summary>1 始まり</summary>
        public VBComponent Item(int index)
        {
            return _items[index - 1];
        }
    }

    public class VBComponent
    {
        internal VBComponent(string name, string code)
        {
            Name = name;
            CodeModule = new CodeModule(code);
        }

        public string Name { get; }

        public CodeModule CodeModule { get; }
    }

    public class CodeModule
    {
        private readonly string[] _lines;

        internal CodeModule(string code)
        {
            _lines = code.Replace("\r\n", "\n").Split('\n');
            if (code == "") _lines = new string[0];
        }

        public int CountOfLines
        {
            get { return _lines.Length; }
        }

        /// <summary>startLine (1 始まり) から count 行</summary>
        public string Lines(int startLine, int count)
        {
            return string.Join("\r\n", _lines.Skip(startLine - 1).Take(count));
        }
    }
}
