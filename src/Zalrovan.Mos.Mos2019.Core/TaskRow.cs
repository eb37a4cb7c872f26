/*
 * Models the exam, project and task hierarchy. A ProjectRow owns its TaskRows, and each TaskRow
 * points back to its project to build its dotted name. For example, exam 1, project 2, task 3
 * gives "1-2-3".
 */
using System.Collections.Generic;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>試験 A のプロジェクト A-B。模擬試験ではプロジェクトごとにファイルを開く</summary>
    public class ProjectRow
    {
        public Course Course { get; set; }
        public int ExamNo { get; set; }
        public int ProjectNo { get; set; }
        public List<TaskRow> Tasks { get; } = new List<TaskRow>();

        /// <summary>"A-B"</summary>
        public string Name
        {
            get { return ExamNo + "-" + ProjectNo; }
        }
    }

    /// <summary>課題 A-B-C。採点クラス VerifierA_B_C が受け持つ</summary>
    public class TaskRow
    {
        public ProjectRow ProjectRow { get; set; }
        public int TaskNo { get; set; }

        /// <summary>"A-B-C"</summary>
        public string Name
        {
            // ProjectRow must be set before Name or ToString is called, because both dereference
            // it.
            get { return ProjectRow.Name + "-" + TaskNo; }
        }

        public override string ToString()
        {
            return Name;
        }
    }
}
