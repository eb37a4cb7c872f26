/*
 * Builds the grader for one task: it creates the course's verifier type by reflection, then fills
 * in the task, the test mode, the answer file and the candidate's file in the personal directory.
 */
using System;
using System.IO;

namespace Zalrovan.Mos.Mos2019.Core
{
    public static class VerifierFactory
    {
        /// <summary>
        /// 課題の採点クラスを作る。受験者のファイルはドキュメントフォルダにある、練習なら課題のファイル、
        /// 模擬試験ならプロジェクトのファイル。解答はコースフォルダの eA-B-f.xlsx。
        /// </summary>
        public static AbstractVerifier GetVerifier(TaskRow taskRow)
        {
            var course = taskRow.ProjectRow.Course;
            var verifier = (AbstractVerifier)Activator.CreateInstance(course.GetTaskType("Verifier", taskRow));
            var content = TestManager.Instance.CurrentTestContent;
            verifier.TaskRow = taskRow;
            // With no current test content the mode falls back to Practice.
            verifier.Mode = content == null ? TestMode.Practice : content.Mode;
            verifier.AnswerFile = course.GetAnswerFile(taskRow.ProjectRow);
            // Only Real mode takes the project-level file name; any other mode uses the task-level
            // one.
            string workFileName = verifier.Mode == TestMode.Real ? course.GetRealFileName(taskRow.ProjectRow) : course.GetPracticeFileName(taskRow);
            // A null name adds nothing to the path, so WorkFile then points at the personal
            // directory itself.
            verifier.WorkFile = new FileInfo(Path.Combine(FileUtility.GetPersonalDirectory().FullName, workFileName ?? ""));
            return verifier;
        }
    }
}
