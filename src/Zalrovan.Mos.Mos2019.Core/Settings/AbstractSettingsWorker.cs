/*
 * Defines the base for each task's Excel settings handler. GetSettingsWorker creates the task's
 * handler by reflection. Each public Backup, RemoveBackup, Remove and Restore call passes straight
 * to the matching protected abstract Inner method that a subclass implements. RestoreMode tells
 * the subclass whether it is handling the user's own settings or the mock exam's in-progress ones.
 */
using System;
using System.IO;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// 課題ごとの Excel の設定 (SettingsWorkerA_B_C)。課題の開始時に利用者の設定を退避 (User) して
    /// 課題の初期設定にし (RemoveSettings)、模擬試験でプロジェクトを離れるときは作業中の設定を退避 (Work) し、
    /// 採点の前に戻し、最後に利用者の設定を戻す。
    /// </summary>
    public abstract class AbstractSettingsWorker
    {
        public enum RestoreMode
        {
            /// <summary>利用者自身の設定</summary>
            User,
            /// <summary>模擬試験の作業中の設定</summary>
            Work,
        }

        /// <summary>課題の設定クラスを作る。課題に設定クラスが無ければ Nothing</summary>
        public static AbstractSettingsWorker GetSettingsWorker(TaskRow taskRow)
        {
            Type type = taskRow.ProjectRow.Course.GetTaskType("SettingsWorker", taskRow);
            // A null type means the task has no handler. Otherwise Activator needs a public
            // parameterless constructor, and the cast throws if the type does not derive from this
            // class.
            return type == null ? null : (AbstractSettingsWorker)Activator.CreateInstance(type);
        }

        public void BackupSettings(RestoreMode mode)
        {
            BackupSettingsInner(mode);
        }

        public void RemoveBackupSettings(RestoreMode mode)
        {
            RemoveBackupSettingsInner(mode);
        }

        /// <summary>課題の初期設定にする</summary>
        public void RemoveSettings()
        {
            RemoveSettingsInner();
        }

        public void RestoreSettings(RestoreMode mode)
        {
            RestoreSettingsInner(mode);
        }

        protected abstract void BackupSettingsInner(RestoreMode mode);

        protected abstract void RemoveBackupSettingsInner(RestoreMode mode);

        protected abstract void RemoveSettingsInner();

        protected abstract void RestoreSettingsInner(RestoreMode mode);

        /// <summary>作業中 (Work) のファイルを退避するフォルダ。無ければ作る</summary>
        protected DirectoryInfo GetBackupWorkPath()
        {
            // CreateDirectory returns the folder whether or not it already exists. The folder is
            // named after the runtime subclass, so each handler type backs up into its own
            // subfolder under Backup.
            return Directory.CreateDirectory(Path.Combine(FileUtility.GetApplicationDataDirectory().FullName, "Backup", GetType().Name));
        }
    }
}
