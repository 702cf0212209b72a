using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.Office.Core;
using Microsoft.Vbe.Interop;

namespace VBACodeAssistantPro
{
    /// <summary>
    /// The add-in's view of the VBA editor: its windows, bars, the active project and code pane,
    /// and the editing actions the shortcuts run on the active code pane.
    /// </summary>
    internal class VBEHelper
    {
        private static VBEHelper instance;

        /// <summary>True while the editor is kept above other windows.</summary>
        internal static bool 已置顶;

        /// <summary>The code manager window, once shown.</summary>
        internal static CodeAssistantForm frm代码管理实例;

        private VBEHelper(Microsoft.Vbe.Interop.VBE vbe)
        {
            VBE = vbe;
        }

        /// <summary>The first call with an editor creates the helper; later calls return it.</summary>
        internal static VBEHelper GetInstance(Microsoft.Vbe.Interop.VBE vbe = null)
        {
            if (instance == null && vbe != null) instance = new VBEHelper(vbe);
            return instance;
        }

        internal Microsoft.Vbe.Interop.VBE VBE { get; }

        internal Window MainWindow => VBE.MainWindow;

        internal IntPtr HWnd => new IntPtr(VBE.MainWindow.HWnd);

        internal CommandBars Commandbars => VBE.CommandBars;

        internal CommandBar ActiveMenuBar => Commandbars.ActiveMenuBar;

        internal CommandBar CodeWindowBar => Commandbars["Code Window"];

        internal CommandBar ImmediateWindowBar => Commandbars["Immediate Window"];

        internal Windows VBEWindows => VBE.Windows;

        internal VBProject GetActiveVBProject() => VBE.ActiveVBProject;

        internal VBProject activevbproject => GetActiveVBProject();

        internal CodePane GetActiveCodePane() => VBE.ActiveCodePane;

        internal CodeModule ActiveCodeModule => GetActiveCodePane()?.CodeModule;

        internal VBComponents VBComponents => GetActiveVBProject()?.VBComponents;

        internal VBComponent SelectedVBComponent => VBE.SelectedVBComponent;

        internal string VBProjectName() => GetActiveVBProject()?.Name;

        /// <summary>The reference to the host application's own library, such as Excel's.</summary>
        internal ReferenceEntry GetApplicationInfo()
        {
            foreach (Reference reference in GetActiveVBProject().References)
            {
                if (reference.BuiltIn && reference.Name != "VBA")
                    return new ReferenceEntry(reference.Name, reference.Description, reference.FullPath, reference.Guid);
            }
            return null;
        }

        /// <summary>The procedures of a module by name, each with the line it starts on.</summary>
        internal Dictionary<string, ProcInfo> getProcDic(CodeModule module)
        {
            var dic = new Dictionary<string, ProcInfo>();
            for (int line = 1; line <= module.CountOfLines; line++)
            {
                string name = module.get_ProcOfLine(line, out vbext_ProcKind kind);
                if (string.IsNullOrEmpty(name) || dic.ContainsKey(name)) continue;
                dic[name] = new ProcInfo { Name = name, StartLine = module.get_ProcBodyLine(name, kind) };
            }
            return dic;
        }

        /// <summary>Shows the code manager, creating it when it is not open.</summary>
        internal void ShowFrmManager()
        {
            if (frm代码管理实例 == null || frm代码管理实例.IsDisposed) frm代码管理实例 = new CodeAssistantForm();
            frm代码管理实例.Show();
            frm代码管理实例.Activate();
        }

        internal void ActivateVBE() => MainWindow.SetFocus();

        /// <summary>Keeps the editor above other windows, or lets it go back.</summary>
        internal void VBE设置置顶(bool topMost, bool activate)
        {
            WIN32.WIN32API.SetWindowPos(HWnd, topMost ? WIN32.WIN32API.HWND_TOPMOST : WIN32.WIN32API.HWND_NOTOPMOST, 0, 0, 0, 0, WIN32.WIN32API.SWP_NOMOVE | WIN32.WIN32API.SWP_NOSIZE);
            已置顶 = topMost;
            if (activate) ActivateVBE();
        }

        internal void VBE取消置顶() => VBE设置置顶(false, false);

        /// <summary>Runs the editing action of that name, as a command-bar item names it.</summary>
        internal void CallByName(string name)
        {
            GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public, null, Type.EmptyTypes, null)?.Invoke(this, null);
        }

        private IEnumerable<int> SelectedLines()
        {
            SelectionState.Refresh();
            int last = SelectionState.EndLine > SelectionState.StartLine && SelectionState.EndColumn == 1 ? SelectionState.EndLine - 1 : SelectionState.EndLine;
            return Enumerable.Range(SelectionState.StartLine, Math.Max(last - SelectionState.StartLine + 1, 1));
        }

        private string LinesText(IEnumerable<int> lines) => ActiveCodeModule[lines.First(), lines.Count()];

        /// <summary>Copies the whole lines of the selection.</summary>
        internal void 复制整行()
        {
            Clipboard.SetText(LinesText(SelectedLines()) + "\r\n");
        }

        /// <summary>Cuts the whole lines of the selection.</summary>
        internal void 剪切整行()
        {
            复制整行();
            整行删除();
        }

        /// <summary>Deletes the whole lines of the selection.</summary>
        internal void 整行删除()
        {
            var lines = SelectedLines().ToList();
            ActiveCodeModule.DeleteLines(lines[0], lines.Count);
            int line = Math.Min(lines[0], Math.Max(ActiveCodeModule.CountOfLines, 1));
            GetActiveCodePane().SetSelection(line, 1, line, 1);
        }

        /// <summary>Comments the selected lines; when all are comments already, uncomments them.</summary>
        internal void 整行注释()
        {
            var module = ActiveCodeModule;
            var lines = SelectedLines().ToList();
            bool uncomment = lines.All(l => module[l, 1].TrimStart().StartsWith("'"));
            foreach (int l in lines)
            {
                string text = module[l, 1];
                int indent = text.Length - text.TrimStart().Length;
                module.ReplaceLine(l, uncomment ? text.Substring(0, indent) + text.Substring(indent + 1) : text.Substring(0, indent) + "'" + text.Substring(indent));
            }
        }

        /// <summary>Turns the selected lines into one string expression joined by line breaks.</summary>
        internal void 字符串拼接()
        {
            var module = ActiveCodeModule;
            var lines = SelectedLines().ToList();
            var parts = lines.Select(l => "\"" + module[l, 1].Replace("\"", "\"\"") + "\"").ToList();
            string joined = string.Join(" & vbCrLf & _\r\n    ", parts);
            module.DeleteLines(lines[0], lines.Count);
            module.InsertLines(lines[0], joined);
        }

        /// <summary>
        /// Opens a new line below the current one with the same indent and puts the caret at its end. The
        /// Enter goes on to the editor, which opens a line at the caret: the caret goes to the end of the
        /// line first, and the new line takes the indent once the key has gone through.
        /// </summary>
        internal void 回车换行()
        {
            SelectionState.Refresh();
            var pane = GetActiveCodePane();
            int line = SelectionState.StartLine;
            string text = pane.CodeModule[line, 1];
            string indent = text.Substring(0, text.Length - text.TrimStart().Length);
            pane.SetSelection(line, text.Length + 1, line, text.Length + 1);
            var timer = new Timer { Interval = 1 };
            timer.Tick += (s, e) =>
            {
                timer.Dispose();
                SelectionState.Refresh();
                if (SelectionState.StartLine != line + 1) return;
                pane.CodeModule.ReplaceLine(line + 1, indent);
                pane.SetSelection(line + 1, indent.Length + 1, line + 1, indent.Length + 1);
            };
            timer.Start();
        }

        /// <summary>Deletes the empty lines of the selection, or of the procedure at the caret when nothing is selected.</summary>
        internal void 删除空行()
        {
            var module = ActiveCodeModule;
            var lines = SelectedLines().ToList();
            string name = module.get_ProcOfLine(SelectionState.StartLine, out vbext_ProcKind kind);
            if (SelectionState.IsSelectionEmpty() && !string.IsNullOrEmpty(name))
                lines = Enumerable.Range(module.get_ProcBodyLine(name, kind), module.get_ProcCountLines(name, kind) - (module.get_ProcBodyLine(name, kind) - module.get_ProcStartLine(name, kind))).ToList();
            foreach (int l in lines.AsEnumerable().Reverse())
            {
                if (module[l, 1].Trim().Length == 0) module.DeleteLines(l, 1);
            }
        }

        /// <summary>Re-indents the procedure around the caret.</summary>
        internal void 函数过程排版()
        {
            SelectionState.Refresh();
            var module = ActiveCodeModule;
            string name = module.get_ProcOfLine(SelectionState.StartLine, out vbext_ProcKind kind);
            int start = string.IsNullOrEmpty(name) ? 1 : module.get_ProcBodyLine(name, kind);
            int count = string.IsNullOrEmpty(name) ? module.CountOfLines : module.get_ProcCountLines(name, kind) - (start - module.get_ProcStartLine(name, kind));
            var indented = VBAIndenter.Instance.Indent(Enumerable.Range(start, count).Select(l => module[l, 1]).ToList());
            for (int i = 0; i < indented.Count; i++)
            {
                if (module[start + i, 1] != indented[i]) module.ReplaceLine(start + i, indented[i]);
            }
        }

        /// <summary>The code without its comments: comment-only lines go, trailing comments are cut.</summary>
        internal static string 多行去注释(string code)
        {
            var kept = new List<string>();
            foreach (string line in code.Replace("\r\n", "\n").Split('\n'))
            {
                bool inString = false;
                int cut = -1;
                for (int i = 0; i < line.Length && cut < 0; i++)
                {
                    if (line[i] == '"') inString = !inString;
                    else if (line[i] == '\'' && !inString) cut = i;
                }
                if (cut < 0 && Regex.IsMatch(line, @"^\s*Rem(\s|$)", RegexOptions.IgnoreCase)) cut = 0;
                string text = cut < 0 ? line : line.Substring(0, cut).TrimEnd();
                if (cut < 0 || text.Trim().Length > 0) kept.Add(text);
            }
            return string.Join("\r\n", kept);
        }

        /// <summary>Writes a form module's exported text back to a .frm file, in the system's ANSI code page.</summary>
        internal static void 窗体模块文件恢复(string path, string content)
        {
            File.WriteAllText(path, content, Encoding.Default);
        }

        /// <summary>A procedure of a module.</summary>
        internal class ProcInfo
        {
            internal string Name;
            internal int StartLine;
        }

        internal enum ScopeKind
        {
            StdModule,
            ClassModule,
            Form
        }

        /// <summary>What a suggestion names: a procedure.</summary>
        internal enum HeaderKind
        {
            Procedure
        }

        /// <summary>The selection of the active code pane, read by Refresh.</summary>
        internal static class SelectionState
        {
            internal static int StartLine, StartColumn, EndLine, EndColumn;

            internal static void Refresh()
            {
                GetInstance().GetActiveCodePane().GetSelection(out StartLine, out StartColumn, out EndLine, out EndColumn);
            }

            internal static bool IsSelectionEmpty() => StartLine == EndLine && StartColumn == EndColumn;

            /// <summary>Moves the caret by that many characters along the line.</summary>
            internal static void MoveCursor(int offset)
            {
                Refresh();
                int column = Math.Max(EndColumn + offset, 1);
                GetInstance().GetActiveCodePane().SetSelection(EndLine, column, EndLine, column);
                Refresh();
            }

            internal static void SetStartLine(int line)
            {
                StartLine = line;
                GetInstance().GetActiveCodePane().SetSelection(StartLine, StartColumn, EndLine, EndColumn);
            }

            /// <summary>Where a new procedure goes: below the one at the caret, else at the caret.</summary>
            internal static int GetInsertLine()
            {
                Refresh();
                var module = GetInstance().ActiveCodeModule;
                string name = module.get_ProcOfLine(StartLine, out vbext_ProcKind kind);
                return string.IsNullOrEmpty(name) ? StartLine : module.get_ProcStartLine(name, kind) + module.get_ProcCountLines(name, kind);
            }
        }

        /// <summary>The text around the caret on its line.</summary>
        internal class SelectionContext
        {
            internal SelectionContext(bool refresh)
            {
                if (refresh) SelectionState.Refresh();
                string line = GetInstance().ActiveCodeModule[SelectionState.EndLine, 1];
                int at = Math.Min(Math.Max(SelectionState.EndColumn - 1, 0), line.Length);
                TextBeforeCursor = line.Substring(0, at);
                TextAfterCursor = line.Substring(at);
            }

            internal string TextBeforeCursor { get; }

            internal string TextAfterCursor { get; }

            /// <summary>True when the caret stands inside a string or a comment.</summary>
            internal bool IsInCommentOrString()
            {
                bool inString = false;
                foreach (char c in TextBeforeCursor)
                {
                    if (c == '"') inString = !inString;
                    else if (c == '\'' && !inString) return true;
                }
                return inString;
            }
        }

        internal static class EditorState
        {
            /// <summary>The word typed last, for the suggestion panel.</summary>
            internal static string LastToken = string.Empty;
        }
    }

    /// <summary>A library reference of a project, as GetApplicationInfo gives the host's.</summary>
    internal class ReferenceEntry
    {
        internal ReferenceEntry(string name, string description, string fullPath, string guid)
        {
            Name = name;
            Description = description;
            FullPath = fullPath;
            Guid = guid;
        }

        internal string Name { get; }
        internal string Description { get; }
        internal string FullPath { get; }
        internal string Guid { get; }

        /// <summary>The file name of the host program, upper case, such as "EXCEL.EXE".</summary>
        internal string GetExeName() => Path.GetFileName(FullPath.Replace('\\', '/')).ToUpperInvariant();
    }
}
