/*
 * Entry point called by the host program. It records the trial flag, resolves the data folder
 * (defaulting to Data beside the executable) and discovers courses there. It then runs the main
 * window on the calling thread until that window closes.
 */
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows.Forms;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>本体の開始点</summary>
    public class Main
    {
        /// <summary>体験版として起動したか</summary>
        public static bool IsTrial { get; private set; }

        /// <summary>
        /// メインウィンドウを開く。dataFolder はコースごとのフォルダを持つフォルダで、空ならプログラムの横の Data。
        /// (C# では型と同じ名前のメンバーを持てないため小文字で書く。VB からは Main.Main で呼べる)
        /// </summary>
        public static void main(ReadOnlyCollection<string> args, bool isTrial, string dataFolder)
        {
            IsTrial = isTrial;
            if (string.IsNullOrEmpty(dataFolder)) dataFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");
            var courses = Course.FindCourses(new DirectoryInfo(dataFolder));
            Application.EnableVisualStyles();
            Application.Run(new MainForm(courses, isTrial));
        }
    }
}
