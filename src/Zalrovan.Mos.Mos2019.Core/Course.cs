/*
 * Discovers courses by reflection. FindCourses scans the program folder for assemblies that
 * reference this Core assembly. FromAssembly turns each one that has at least one concrete
 * verifier class into a Course. Class names of the form VerifierA_B_C or SettingsWorkerA_B_C
 * supply task numbers, which are deduplicated, sorted and grouped into projects by exam and
 * project number. The remaining methods build file names inside the course's data folder from task
 * and project names, and look up a task's class again by name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;

namespace Zalrovan.Mos.Mos2019.Core
{
    /// <summary>
    /// コース。採点クラス VerifierA_B_C を持つプログラムの部品 (アセンブリ) 1 つが 1 コースで、
    /// 採点クラスか設定クラス SettingsWorkerA_B_C のある課題 A-B-C を持つ。
    /// 課題ファイルはデータフォルダの中のアセンブリ名のフォルダに置く。
    /// </summary>
    public class Course
    {
        /// <summary>
        /// Groups 2 to 4 are the exam, project and task numbers, so "Verifier1_2_3" gives 1, 2 and
        /// 3; the anchors reject longer names such as "Verifier1_2_3Base".
        /// </summary>
        private static readonly Regex TaskTypeName = new Regex(@"^(Verifier|SettingsWorker)(\d+)_(\d+)_(\d+)$");

        public Assembly Assembly { get; private set; }
        public string Name { get; private set; }
        public DirectoryInfo Folder { get; private set; }
        public List<ProjectRow> Projects { get; } = new List<ProjectRow>();

        public IEnumerable<TaskRow> Tasks
        {
            get { return Projects.SelectMany(p => p.Tasks); }
        }

        /// <summary>アセンブリの採点クラスからコースを作る。採点クラスが無ければ Nothing</summary>
        public static Course FromAssembly(Assembly assembly, DirectoryInfo dataFolder)
        {
            // The course folder is Path.Combine(dataFolder, assembly short name) and is set
            // whether or not it exists; the file helpers below check Folder.Exists.
            var course = new Course { Assembly = assembly, Folder = new DirectoryInfo(Path.Combine(dataFolder.FullName, assembly.GetName().Name)) };
            var title = assembly.GetCustomAttribute<AssemblyTitleAttribute>();
            // A missing or empty title attribute falls back to the assembly's short name.
            course.Name = title == null || title.Title == "" ? assembly.GetName().Name : title.Title;
            var numbers = new List<int[]>();
            bool hasVerifier = false;
            foreach (var type in GetLoadableTypes(assembly))
            {
                var match = TaskTypeName.Match(type.Name);
                if (!match.Success || type.IsAbstract) continue;
                // A Verifier name counts only if the type derives from AbstractVerifier. Any
                // matching type that derives from neither base is skipped. A settings worker adds
                // its numbers but does not by itself make the assembly a course.
                if (match.Groups[1].Value == "Verifier" && typeof(AbstractVerifier).IsAssignableFrom(type)) hasVerifier = true;
                else if (!typeof(AbstractSettingsWorker).IsAssignableFrom(type)) continue;
                numbers.Add(new[] { int.Parse(match.Groups[2].Value), int.Parse(match.Groups[3].Value), int.Parse(match.Groups[4].Value) });
            }
            // Without a concrete verifier the assembly is not a course, even if it has settings
            // workers.
            if (!hasVerifier) return null;
            // A task with both a verifier and a settings worker yields the same numbers twice, and
            // grouping by "A-B-C" keeps one. The sort is numeric, so 1_2_10 comes after 1_2_9.
            foreach (var n in numbers.GroupBy(n => string.Join("-", n)).Select(g => g.First()).OrderBy(n => n[0]).ThenBy(n => n[1]).ThenBy(n => n[2]))
            {
                // Because the numbers arrive sorted, projects are created in exam/project order
                // and tasks join their project in task order.
                var project = course.Projects.FirstOrDefault(p => p.ExamNo == n[0] && p.ProjectNo == n[1]);
                if (project == null)
                {
                    project = new ProjectRow { Course = course, ExamNo = n[0], ProjectNo = n[1] };
                    course.Projects.Add(project);
                }
                project.Tasks.Add(new TaskRow { ProjectRow = project, TaskNo = n[2] });
            }
            return course;
        }

        private static IEnumerable<Type> GetLoadableTypes(Assembly assembly)
        {
            try
            {
                return assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                // When some types fail to load, the loaded ones are still used; null entries stand
                // for the types that failed.
                return ex.Types.Where(t => t != null);
            }
        }

        /// <summary>プログラムのフォルダにあり、採点クラスを持つ部品のコース</summary>
        public static List<Course> FindCourses(DirectoryInfo dataFolder)
        {
            var courses = new List<Course>();
            string coreName = typeof(Course).Assembly.GetName().Name;
            // Only the application base folder is searched. Files are sorted ordinally so that
            // course order is the same on every run.
            var files = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat(Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.exe"));
            foreach (string file in files.OrderBy(f => f, StringComparer.Ordinal))
            {
                try
                {
                    var name = AssemblyName.GetAssemblyName(file);
                    // An assembly already loaded into the domain is reused by short name instead
                    // of being loaded again.
                    var assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name.Name) ?? Assembly.Load(name);
                    // Only assemblies that reference the Core are considered, which also excludes
                    // the Core itself.
                    if (!assembly.GetReferencedAssemblies().Any(r => r.Name == coreName)) continue;
                    var course = FromAssembly(assembly, dataFolder);
                    if (course != null) courses.Add(course);
                }
                catch (BadImageFormatException)
                {
                    // .NET のアセンブリではないファイル
                }
            }
            return courses;
        }

        /// <summary>練習用のファイル eA-B-C.xlsx (マクロの課題は .xlsm)</summary>
        public string GetPracticeFileName(TaskRow task)
        {
            // When several files match, such as e1-2-3.xlsm and e1-2-3.xlsx, the ordinally first
            // name wins (.xlsm). With no folder or no match, the .xlsx name is returned anyway.
            var file = Folder.Exists ? Folder.GetFiles("e" + task.Name + ".xls*").OrderBy(f => f.Name, StringComparer.Ordinal).FirstOrDefault() : null;
            return file == null ? "e" + task.Name + ".xlsx" : file.Name;
        }

        /// <summary>模範解答 eA-B-f.xlsx</summary>
        public FileInfo GetAnswerFile(ProjectRow project)
        {
            return new FileInfo(Path.Combine(Folder.FullName, "e" + project.Name + "-f.xlsx"));
        }

        /// <summary>模擬試験のプロジェクトのファイル eA-B_タイトル_bp.xlsx の名前。無ければ Nothing</summary>
        public string GetRealFileName(ProjectRow project)
        {
            if (!Folder.Exists) return null;
            // Returns only the file name, not the full path; when several files match, the
            // ordinally first one wins.
            var file = Folder.GetFiles("e" + project.Name + "_*_bp.xls*").OrderBy(f => f.Name, StringComparer.Ordinal).FirstOrDefault();
            return file?.Name;
        }

        /// <summary>課題のクラス (prefix は "Verifier" か "SettingsWorker")。無ければ Nothing</summary>
        public Type GetTaskType(string prefix, TaskRow task)
        {
            // Maps the task name back to a class name by turning hyphens into underscores: prefix
            // "Verifier" with name "1-2-3" looks for Verifier1_2_3. The first type with that
            // simple name, in any namespace, is returned.
            return GetLoadableTypes(Assembly).FirstOrDefault(t => t.Name == prefix + task.Name.Replace('-', '_'));
        }

        public override string ToString()
        {
            return Name;
        }
    }
}
