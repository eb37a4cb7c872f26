/*
 * Finds the folders the program uses and keeps the tab-separated results file. That file lives in
 * a folder from settings, or in a default folder under local application data, and the folder is
 * created on demand. Each graded task appends one line. MoveResultData moves the file between two
 * folders, appending it to an existing file when one is already there.
 */
using System;
using System.IO;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>ファイルとフォルダの操作</summary>
    public static class FileUtility
    {
        /// <summary>採点結果を書き込む結果データのファイル名</summary>
        public const string ResultDataFileName = "ResultData.dat";

        /// <summary>ユーザーのドキュメント (練習ファイルを置く) フォルダ</summary>
        public static DirectoryInfo GetPersonalDirectory()
        {
            return new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal));
        }

        /// <summary>このプログラムのデータ (ログ、バックアップ、既定の結果データ) のフォルダ。無ければ作る</summary>
        public static DirectoryInfo GetApplicationDataDirectory()
        {
            // CreateDirectory returns the existing folder when it is already there, so repeated
            // calls just return it.
            return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zalrovan.Mos"));
        }

        /// <summary>Excel のリボンとクイックアクセスツールバーの設定 (Excel.officeUI) のフォルダ</summary>
        public static DirectoryInfo GetOfficeUiSettingsDirectory()
        {
            return new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Office"));
        }

        /// <summary>結果データのフォルダ。設定が空なら既定のフォルダ</summary>
        public static DirectoryInfo GetResultDataDirectory()
        {
            string path = SettingUtility.Instance.ResultDatSavePath;
            // A setting that is only whitespace counts as empty.
            if (string.IsNullOrWhiteSpace(path)) path = Path.Combine(GetApplicationDataDirectory().FullName, "Result");
            return Directory.CreateDirectory(path);
        }

        /// <summary>結果データを古いフォルダから新しいフォルダへ移す。新しいフォルダに既にあれば後ろに足す</summary>
        public static void MoveResultData(DirectoryInfo oldDirectory, DirectoryInfo newDirectory)
        {
            var source = new FileInfo(Path.Combine(oldDirectory.FullName, ResultDataFileName));
            // Trailing separators are trimmed so "C:\R\" and "C:\R" count as the same folder, and
            // the file is not moved onto itself. The comparison is case-sensitive.
            if (!source.Exists || oldDirectory.FullName.TrimEnd('/', '\\') == newDirectory.FullName.TrimEnd('/', '\\')) return;
            newDirectory.Create();
            string destination = Path.Combine(newDirectory.FullName, ResultDataFileName);
            if (File.Exists(destination))
            {
                // The old contents go after the lines already in the destination, then the source
                // is deleted.
                File.AppendAllText(destination, File.ReadAllText(source.FullName));
                source.Delete();
            }
            else
            {
                source.MoveTo(destination);
            }
        }

        /// <summary>採点結果を 1 行、結果データに足す</summary>
        public static void WriteResultData(string courseName, string taskName, TestMode mode, bool result)
        {
            // The columns are time, user name, course, task name such as "1-2-3", the mode's enum
            // name such as "Real", and ○ or ×. Lines are appended, so earlier results are kept.
            string line = string.Join("\t", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), SettingUtility.Instance.UserName, courseName, taskName, mode, result ? "○" : "×");
            File.AppendAllText(Path.Combine(GetResultDataDirectory().FullName, ResultDataFileName), line + Environment.NewLine);
        }

        public static void DeleteFile(FileInfo file)
        {
            // A missing file is ignored.
            if (file.Exists) file.Delete();
        }
    }
}
