/*
 * Runs one practice or mock-exam session. The constructor fixes the task list and one settings
 * worker per task, matched by index. Start backs up the user's settings, clears them, opens the
 * first file and registers the session in TestManager. Grade saves and closes the workbook,
 * verifies each task, restores the user's settings and unregisters the session. RealTestContent
 * moves through its projects with NextProject, storing each project's Excel status and work-time
 * settings as it leaves, and restores those settings project by project before grading. The
 * sequence is Start, any NextProject calls, then Grade.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>練習か模擬試験の 1 回分。開始すると課題のファイルをドキュメントフォルダに写して Excel で開く</summary>
    public abstract class TestContent
    {
        protected TestContent(TestMode mode, IEnumerable<TaskRow> tasks)
        {
            Mode = mode;
            Tasks = tasks.ToList();
            // Workers stays aligned with Tasks by index, with null for tasks that have no settings
            // class. ForEachWorker relies on that alignment.
            Workers = Tasks.Select(AbstractSettingsWorker.GetSettingsWorker).ToList();
        }

        public TestMode Mode { get; }

        /// <summary>採点する課題</summary>
        public List<TaskRow> Tasks { get; }

        /// <summary>課題ごとの設定クラス (無い課題は Nothing)</summary>
        protected List<AbstractSettingsWorker> Workers { get; }

        /// <summary>課題の採点結果 (採点前は空)</summary>
        public Dictionary<TaskRow, bool> Results { get; } = new Dictionary<TaskRow, bool>();

        /// <summary>利用者の設定を退避し、課題の初期設定にして、最初のファイルを開く</summary>
        public void Start()
        {
            // The backup has to come before RemoveSettings so the user's own settings can be put
            // back after grading or after a failed start.
            ForEachWorker(Tasks, w => w.BackupSettings(AbstractSettingsWorker.RestoreMode.User));
            ForEachWorker(Tasks, w => w.RemoveSettings());
            // If opening fails, the user's settings are restored before the exception is rethrown,
            // and the session is not registered as current.
            try
            {
                OpenFirst();
            }
            catch
            {
                RestoreUserSettings();
                throw;
            }
            TestManager.Instance.CurrentTestContent = this;
        }

        protected abstract void OpenFirst();

        /// <summary>コースフォルダのファイルをドキュメントフォルダに写して Excel で開く</summary>
        protected static void CopyAndOpen(Course course, string fileName)
        {
            // The copy goes to the user's Documents folder, and a file with the same name there is
            // overwritten.
            var destination = new FileInfo(Path.Combine(FileUtility.GetPersonalDirectory().FullName, fileName));
            File.Copy(Path.Combine(course.Folder.FullName, fileName), destination.FullName, true);
            Excel16Manager.Instance.Open(destination);
        }

        /// <summary>ブックを保存して閉じ、課題を採点し、結果データに書き、利用者の設定を戻す</summary>
        public Dictionary<TaskRow, bool> Grade()
        {
            // Finish runs first so the workbook is saved and closed before any task is verified.
            Finish();
            GradeInner();
            RestoreUserSettings();
            TestManager.Instance.CurrentTestContent = null;
            return Results;
        }

        /// <summary>利用者の設定を戻し、退避を消す</summary>
        private void RestoreUserSettings()
        {
            ForEachWorker(Tasks, w => w.RestoreSettings(AbstractSettingsWorker.RestoreMode.User));
            // Both the User and Work backups are removed, so none of this session's backups
            // remain.
            ForEachWorker(Tasks, w => w.RemoveBackupSettings(AbstractSettingsWorker.RestoreMode.User));
            ForEachWorker(Tasks, w => w.RemoveBackupSettings(AbstractSettingsWorker.RestoreMode.Work));
        }

        /// <summary>開いているブックを保存して閉じる</summary>
        protected abstract void Finish();

        protected virtual void GradeInner()
        {
            foreach (var task in Tasks) GradeTask(task);
        }

        /// <summary>課題を採点する。採点クラスの無い課題 (設定クラスだけの課題) は採点しない</summary>
        protected void GradeTask(TaskRow task)
        {
            // Tasks with no verifier type are skipped and get no entry in Results, so Results can
            // have fewer entries than Tasks.
            if (task.ProjectRow.Course.GetTaskType("Verifier", task) == null) return;
            bool result = VerifierFactory.GetVerifier(task).Verify();
            // Assigning through the indexer replaces any earlier result for the same task.
            Results[task] = result;
            FileUtility.WriteResultData(task.ProjectRow.Course.Name, task.Name, Mode, result);
        }

        protected void ForEachWorker(IEnumerable<TaskRow> tasks, System.Action<AbstractSettingsWorker> action)
        {
            foreach (var task in tasks)
            {
                // IndexOf on the full Tasks list maps a task from any subset, such as one
                // project's tasks, back to its worker. Every task passed in must belong to Tasks.
                var worker = Workers[Tasks.IndexOf(task)];
                if (worker != null) action(worker);
            }
        }
    }

    /// <summary>1 課題の練習</summary>
    public class PracticeTestContent : TestContent
    {
        public PracticeTestContent(TaskRow task) : base(TestMode.Practice, new[] { task })
        {
        }

        protected override void OpenFirst()
        {
            // The constructor passes a one-element array, so Tasks[0] is the only task.
            var task = Tasks[0];
            CopyAndOpen(task.ProjectRow.Course, task.ProjectRow.Course.GetPracticeFileName(task));
        }

        protected override void Finish()
        {
            Excel16Manager.Instance.SaveAndClose();
        }
    }

    /// <summary>試験 A の模擬試験。プロジェクト A-1、A-2 … を順に解く</summary>
    public class RealTestContent : TestContent
    {
        /// <summary>
        /// An entry here marks that the project has already been left, and Finish checks for it.
        /// </summary>
        private readonly Dictionary<ProjectRow, Excel16Manager.Excel15Status> _lastStatuses = new Dictionary<ProjectRow, Excel16Manager.Excel15Status>();

        /// <summary>projects は試験 A のプロジェクト (メインウィンドウはその試験のすべてを渡す)</summary>
        public RealTestContent(IEnumerable<ProjectRow> projects) : base(TestMode.Real, projects.SelectMany(p => p.Tasks))
        {
            Projects = projects.ToList();
        }

        public List<ProjectRow> Projects { get; }

        /// <summary>いま開いているプロジェクトの位置</summary>
        public int CurrentProjectIndex { get; private set; } = -1;

        /// <summary>プロジェクトを離れたときの Excel の状態。まだ離れていないプロジェクトは Nothing</summary>
        public Excel16Manager.Excel15Status LastStatuses(ProjectRow project)
        {
            Excel16Manager.Excel15Status status;
            return _lastStatuses.TryGetValue(project, out status) ? status : null;
        }

        public bool HasNextProject
        {
            get { return CurrentProjectIndex + 1 < Projects.Count; }
        }

        protected override void OpenFirst()
        {
            NextProject();
        }

        /// <summary>いまのプロジェクトを離れて次のプロジェクトのファイルを開く</summary>
        public void NextProject()
        {
            // On the first call the index is -1, so Finish does nothing. Callers check
            // HasNextProject first, because the index is advanced without a bound check.
            Finish();
            CurrentProjectIndex++;
            var project = Projects[CurrentProjectIndex];
            CopyAndOpen(project.Course, project.Course.GetRealFileName(project));
        }

        /// <summary>ブックを保存して閉じ、Excel の状態と作業中の設定を退避する</summary>
        protected override void Finish()
        {
            // This covers the first NextProject, which runs before any project is open.
            if (CurrentProjectIndex < 0 || CurrentProjectIndex >= Projects.Count) return;
            var project = Projects[CurrentProjectIndex];
            // A project already left is not saved and backed up a second time.
            if (_lastStatuses.ContainsKey(project)) return;
            _lastStatuses[project] = Excel16Manager.Instance.SaveAndClose();
            // The Work backup records the settings as they were when this project was left, so
            // grading can restore them even after later projects change them.
            ForEachWorker(project.Tasks, w => w.BackupSettings(AbstractSettingsWorker.RestoreMode.Work));
        }

        /// <summary>プロジェクトごとに作業中の設定を戻してから、その課題を採点する</summary>
        protected override void GradeInner()
        {
            foreach (var project in Projects)
            {
                // Each project's Work settings are restored before its tasks are verified, so each
                // task is graded under the settings from its own project.
                ForEachWorker(project.Tasks, w => w.RestoreSettings(AbstractSettingsWorker.RestoreMode.Work));
                foreach (var task in project.Tasks) GradeTask(task);
            }
        }
    }
}
