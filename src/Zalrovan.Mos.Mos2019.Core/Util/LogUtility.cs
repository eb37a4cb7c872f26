/*
 * Appends one timestamped line per call to a single log file under the application data directory.
 * WriteEntry puts the method's type-qualified name before the message, and WriteException puts the
 * exception's text after it. Both go through Write, which serializes appends under one lock.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>ログファイル (ローカルアプリケーションデータの Zalrovan.Mos\mos.log) への書き込み</summary>
    public static class LogUtility
    {
        private static readonly object Lock = new object();

        public static string LogFilePath
        {
            get { return Path.Combine(FileUtility.GetApplicationDataDirectory().FullName, "mos.log"); }
        }

        public static void WriteEntry(MethodBase method, string message, TraceEventType eventType)
        {
            // A null method gives an empty name, so the logged text then starts with a space.
            string name = method == null ? "" : method.DeclaringType?.FullName + "." + method.Name;
            Write(eventType, name + " " + message);
        }

        public static void WriteException(Exception ex, TraceEventType eventType, string message)
        {
            Write(eventType, message + Environment.NewLine + ex);
        }

        private static void Write(TraceEventType eventType, string text)
        {
            lock (Lock)
            {
                File.AppendAllText(LogFilePath, string.Format("{0:yyyy/MM/dd HH:mm:ss} [{1}] {2}{3}", DateTime.Now, eventType, text, Environment.NewLine));
            }
        }
    }
}
