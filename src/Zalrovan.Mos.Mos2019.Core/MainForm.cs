/*
 * Builds the main window in code, with a course box, task list, result list and action buttons,
 * plus a small settings dialog. The practice, exam, next and grade handlers go through Run, which
 * reports errors and then calls UpdateButtons. The enabled state therefore follows
 * TestManager.Instance.CurrentTestContent: while it is null, the user can pick a course and task
 * and start; otherwise only grading is offered, plus moving on during a mock exam. Starting either
 * mode hands a TestContent to Begin.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>メインウィンドウ: コースと課題を選び、練習か模擬試験を始めて採点する</summary>
    public class MainForm : Form
    {
        private readonly ComboBox _courseBox = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 300 };
        private readonly ListBox _taskList = new ListBox { Width = 300, Height = 300 };
        private readonly ListBox _resultList = new ListBox { Width = 300, Height = 300 };
        private readonly Button _practiceButton = new Button { Text = "練習開始", AutoSize = true };
        private readonly Button _realButton = new Button { Text = "模擬試験開始", AutoSize = true };
        private readonly Button _nextButton = new Button { Text = "次のプロジェクト", AutoSize = true };
        private readonly Button _gradeButton = new Button { Text = "採点", AutoSize = true };
        private readonly Button _settingsButton = new Button { Text = "設定", AutoSize = true };
        private readonly Label _statusLabel = new Label { AutoSize = true };

        public MainForm(List<Course> courses, bool isTrial)
        {
            var entry = Assembly.GetEntryAssembly();
            // The title prefers the entry assembly's title attribute, then its name, and falls
            // back to a fixed text when there is no entry assembly.
            string title = entry == null ? "MOS Excel 2019" : entry.GetCustomAttribute<AssemblyTitleAttribute>()?.Title ?? entry.GetName().Name;
            Text = isTrial ? title + " 体験版" : title;
            ClientSize = new Size(660, 440);

            var lists = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.LeftToRight };
            var left = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true };
            left.Controls.AddRange(new Control[] { new Label { Text = "コース", AutoSize = true }, _courseBox, new Label { Text = "課題", AutoSize = true }, _taskList });
            var right = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true };
            right.Controls.AddRange(new Control[] { new Label { Text = "採点結果", AutoSize = true }, _resultList });
            lists.Controls.AddRange(new Control[] { left, right });
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true };
            buttons.Controls.AddRange(new Control[] { _practiceButton, _realButton, _nextButton, _gradeButton, _settingsButton, _statusLabel });
            Controls.Add(lists);
            Controls.Add(buttons);

            // The settings button is shown only when the stored setting allows it.
            _settingsButton.Visible = SettingUtility.Instance.SettingsButton_Visible;
            _courseBox.Items.AddRange(courses.ToArray());
            _courseBox.SelectedIndexChanged += (s, e) => ShowTasks();
            _practiceButton.Click += (s, e) => Run(() => Begin(new PracticeTestContent(SelectedTask)));
            // The mock exam takes every project of the selected course that has the selected
            // task's exam number, in course order; selecting any task of exam 2 starts all exam 2
            // projects.
            _realButton.Click += (s, e) => Run(() => Begin(new RealTestContent(SelectedCourse.Projects.Where(p => p.ExamNo == SelectedTask.ProjectRow.ExamNo))));
            _nextButton.Click += (s, e) => Run(NextProject);
            _gradeButton.Click += (s, e) => Run(Grade);
            // The settings dialog is modal and does not go through Run, so the buttons are not
            // refreshed after it closes.
            _settingsButton.Click += (s, e) => new SettingsForm().ShowDialog(this);
            // Selecting the first course raises SelectedIndexChanged, which fills the task list.
            // With no courses the list stays empty and the start buttons stay disabled.
            if (courses.Count > 0) _courseBox.SelectedIndex = 0;
            UpdateButtons();
        }

        private Course SelectedCourse
        {
            get { return (Course)_courseBox.SelectedItem; }
        }

        private TaskRow SelectedTask
        {
            get { return (TaskRow)_taskList.SelectedItem; }
        }

        private TestContent Current
        {
            get { return TestManager.Instance.CurrentTestContent; }
        }

        private void ShowTasks()
        {
            _taskList.Items.Clear();
            // Fills the list with the course's tasks in project and task order, then selects the
            // first one so a start button always has a task to use.
            _taskList.Items.AddRange(SelectedCourse.Tasks.ToArray());
            if (_taskList.Items.Count > 0) _taskList.SelectedIndex = 0;
        }

        private void Begin(TestContent content)
        {
            // The content is started first; if Start throws, Run reports the error and the result
            // list keeps the previous results.
            content.Start();
            _resultList.Items.Clear();
            ShowStatus();
        }

        private void NextProject()
        {
            ((RealTestContent)Current).NextProject();
            ShowStatus();
        }

        private void Grade()
        {
            // Each graded pair is listed as the task name followed by ○ for pass or × for fail.
            // Results accumulate over repeated grading until the next Begin clears the list.
            foreach (var result in Current.Grade())
            {
                _resultList.Items.Add(result.Key.Name + "  " + (result.Value ? "○" : "×"));
            }
            _statusLabel.Text = "採点しました";
        }

        private void ShowStatus()
        {
            // Any content that is not a RealTestContent is shown as practice, using its first
            // task's name.
            var real = Current as RealTestContent;
            _statusLabel.Text = real == null
                ? Current.Tasks[0].Name + " を練習中"
                : "模擬試験 プロジェクト " + real.Projects[real.CurrentProjectIndex].Name + " を実施中";
        }

        /// <summary>ボタンの処理を実行し、失敗したら記録して知らせる</summary>
        private void Run(Action action)
        {
            try
            {
                action();
            }
            catch (Exception ex)
            {
                LogUtility.WriteException(ex, TraceEventType.Error, "操作に失敗");
                MessageBox.Show(this, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            // Runs after both success and failure, so the buttons reflect whatever state the
            // action left behind.
            UpdateButtons();
        }

        private void UpdateButtons()
        {
            // A test is running exactly when TestManager has a current content, and the selection
            // controls stay locked for as long as it does.
            bool idle = Current == null;
            _courseBox.Enabled = idle;
            _taskList.Enabled = idle;
            _practiceButton.Enabled = idle && _taskList.Items.Count > 0;
            _realButton.Enabled = idle && _taskList.Items.Count > 0;
            // Next is enabled only during a mock exam that still has a following project.
            _nextButton.Enabled = Current is RealTestContent real && real.HasNextProject;
            _gradeButton.Enabled = !idle;
        }
    }

    /// <summary>設定画面: 結果データのフォルダと利用者名を SettingUtility に設定する</summary>
    public class SettingsForm : Form
    {
        public SettingsForm()
        {
            Text = "設定";
            ClientSize = new Size(420, 130);
            var setting = SettingUtility.Instance;
            // A null setting shows as an empty box, and saving then stores an empty string rather
            // than null.
            var pathBox = new TextBox { Text = setting.ResultDatSavePath ?? "", Width = 300 };
            var userBox = new TextBox { Text = setting.UserName ?? "", Width = 300 };
            var okButton = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var panel = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown };
            panel.Controls.AddRange(new Control[] { new Label { Text = "結果データの保存先", AutoSize = true }, pathBox, new Label { Text = "ユーザー名", AutoSize = true }, userBox, okButton });
            Controls.Add(panel);
            AcceptButton = okButton;
            okButton.Click += (s, e) =>
            {
                // The values are written back only when OK is clicked; closing the dialog any
                // other way leaves the settings unchanged.
                setting.ResultDatSavePath = pathBox.Text;
                setting.UserName = userBox.Text;
            };
        }
    }
}
