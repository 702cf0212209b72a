using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using E8Hook;
using Microsoft.Office.Core;
using Microsoft.Vbe.Interop;
using VBACodeAssistantPro;

/// <summary>
/// The menu captions: each tag is shown as its entry in the translation file beside the settings
/// (Translation.txt, "tag=caption" lines), or as itself where there is none.
/// </summary>
internal sealed class Translator
{
    internal enum TranslationFlag
    {
        All,
        dx
    }

    private static Translator instance;
    private readonly Dictionary<string, string> captions = new Dictionary<string, string>();

    private Translator(TranslationFlag flag)
    {
        Apply(flag);
    }

    internal static Translator GetInstance(TranslationFlag flag) => instance ?? (instance = new Translator(flag));

    /// <summary>Reads the captions anew; dx keeps only the entries of the menu bar's own tags.</summary>
    internal void Apply(TranslationFlag newFlag)
    {
        captions.Clear();
        string file = Path.Combine(AppConstants.AppdataDirectory ?? string.Empty, "Translation.txt");
        if (!File.Exists(file)) return;
        foreach (string line in File.ReadAllLines(file))
        {
            int eq = line.IndexOf('=');
            if (eq > 0) captions[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
        }
    }

    /// <summary>The caption of a tag: its translation, else the default given, else the tag.</summary>
    internal string GetCaption(string key, string dflt)
    {
        if (key != null && captions.TryGetValue(key, out string caption)) return caption;
        return string.IsNullOrEmpty(dflt) ? key : dflt;
    }
}

internal sealed partial class VbeAddinManager
{
    /// <summary>One control's click source and the handler joined to it.</summary>
    private sealed class ControlClickHandler
    {
        internal CommandBarEvents Events;
        internal _dispCommandBarControlEvents_ClickEventHandler Handler;
    }

    /// <summary>Passes the control's clicks on to SuperClickEvent, as the editor raises them.</summary>
    internal void HandleClickEvent(CommandBarControl control)
    {
        if (control == null) return;
        var record = new ControlClickHandler { Events = VBE.Events.get_CommandBarEvents(control) };
        record.Handler = (object clicked, ref bool handled, ref bool cancelDefault) =>
        {
            SuperClickEvent?.Invoke(clicked as CommandBarButton, ref cancelDefault);
        };
        record.Events.Click += record.Handler;
        DisposeListCommandBarControls.Add(record);
    }

    private void clearEvent()
    {
        foreach (ControlClickHandler record in DisposeListCommandBarControls) record.Events.Click -= record.Handler;
        DisposeListCommandBarControls.Clear();
    }
}

/// <summary>Turns the editor's component events into .NET events.</summary>
internal class VBComponentsEventsSink : _dispVBComponentsEvents
{
    public event EventHandler<DispatcherEventArgs<VBComponent>> VBComponentAdded;
    public event EventHandler<DispatcherEventArgs<VBComponent>> VBComponentRemoved;
    public event EventHandler<DispatcherEventArgs<VBComponent>> VBComponentSelected;
    public event EventHandler<DispatcherEventArgs<VBComponent>> VBComponentActivated;

    public void ItemAdded(VBComponent VBComponent) => VBComponentAdded?.Invoke(this, new DispatcherEventArgs<VBComponent>(VBComponent));
    public void ItemRemoved(VBComponent VBComponent) => VBComponentRemoved?.Invoke(this, new DispatcherEventArgs<VBComponent>(VBComponent));
    public void ItemSelected(VBComponent VBComponent) => VBComponentSelected?.Invoke(this, new DispatcherEventArgs<VBComponent>(VBComponent));
    public void ItemActivated(VBComponent VBComponent) => VBComponentActivated?.Invoke(this, new DispatcherEventArgs<VBComponent>(VBComponent));
}

/// <summary>Turns the editor's project events into .NET events.</summary>
internal class VBProjectsEventsSink : _dispVBProjectsEvents
{
    public event EventHandler<DispatcherEventArgs<VBProject>> ProjectAdded;
    public event EventHandler<DispatcherEventArgs<VBProject>> ProjectRemoved;
    public event EventHandler<DispatcherEventArgs<VBProject>> ProjectActivated;

    public void ItemAdded(VBProject VBProject) => ProjectAdded?.Invoke(this, new DispatcherEventArgs<VBProject>(VBProject));
    public void ItemRemoved(VBProject VBProject) => ProjectRemoved?.Invoke(this, new DispatcherEventArgs<VBProject>(VBProject));
    public void ItemActivated(VBProject VBProject) => ProjectActivated?.Invoke(this, new DispatcherEventArgs<VBProject>(VBProject));
}

internal sealed partial class VbeProjectWatcher
{
    internal sealed partial class ExcelState
    {
        private void InitializeComponent()
        {
            legacyItems = new ArrayList();
        }

        /// <summary>Takes the suggestions of the active project anew.</summary>
        internal static void Refresh()
        {
            inputItems = new List<ExcelHelper.InputItem>(ProjectState.GetSnapshot().InputItems);
            ProjectState.NeedsRefresh = false;
        }

        internal static void Refresh(VBProject project)
        {
            if (project != null) project.VBE.ActiveVBProject = project;
            Refresh();
        }

        /// <summary>The project given, else the active one, with its suggestions brought up to date.</summary>
        internal static VBProject GetVBProject(VBProject project)
        {
            if (ProjectState.NeedsRefresh) Refresh(project);
            return project ?? VBEHelper.GetInstance(null).GetActiveVBProject();
        }
    }
}

/// <summary>Makes one instance of a form, as its callers ask for it.</summary>
internal static class InstanceFactory<T> where T : new()
{
    internal static T Create() => new T();
}

/// <summary>A window handle as an owner for the add-in's dialogs.</summary>
internal sealed class WindowHandleWrapper : IWin32Window
{
    internal WindowHandleWrapper(int hwnd)
    {
        Handle = new IntPtr(hwnd);
    }

    public IntPtr Handle { get; }

    /// <summary>The editor's main window, as the owner of the add-in's windows.</summary>
    internal static WindowHandleWrapper GetVbeOwner() => new WindowHandleWrapper(VBEHelper.GetInstance(null).MainWindow.HWnd);
}

/// <summary>A window's place on the screen.</summary>
internal sealed class WindowHandleInfo
{
    private readonly IntPtr handle;

    internal WindowHandleInfo(IntPtr handle)
    {
        this.handle = handle;
    }

    /// <summary>The window's top edge on the screen.</summary>
    internal int 获取顶部高度()
    {
        var control = Control.FromHandle(handle);
        return control != null ? control.PointToScreen(Point.Empty).Y : WIN32.WIN32API.GetWindowPosition(handle).y;
    }
}

/// <summary>
/// The suggestion panel: candidates from the active project's procedures and the library's hints
/// for the word typed, shown at the caret; choosing one writes it in place of the word.
/// </summary>
internal sealed class CodeSuggestForm : Form
{
    private readonly ListBox list = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
    private readonly Label detail = new Label { Dock = DockStyle.Bottom, Height = 60, Visible = false };
    private Keys lastKey;
    private bool pinned;

    internal bool HidePending;

    public CodeSuggestForm()
    {
        FormBorderStyle = FormBorderStyle.SizableToolWindow;
        ShowInTaskbar = false;
        StartPosition = FormStartPosition.Manual;
        Size = new Size(320, 200);
        Controls.Add(list);
        Controls.Add(detail);
        list.DoubleClick += (s, e) => Choose();
        list.SelectedIndexChanged += (s, e) => { if (detail.Visible) UpdateDetail(); };
    }

    /// <summary>The panel shows beside the caret without taking the keyboard from the code window.</summary>
    protected override bool ShowWithoutActivation => true;

    internal bool IsPinned() => pinned;

    internal void SetLastKey(Keys key) => lastKey = key;

    /// <summary>The word before the caret.</summary>
    private static string WordAtCaret() => LastWord(new VBEHelper.SelectionContext(true).TextBeforeCursor);

    private static string LastWord(string text) => Regex.Match(text, @"[\w\u4e00-\u9fa5]*$").Value;

    /// <summary>Lists the candidates for the word at the caret, or all of them when there is no word.</summary>
    internal void SearchFromInput() => Fill(WordAtCaret(), true);

    /// <summary>Lists the candidates starting with the text (or the word at the caret); false when there are none.</summary>
    internal bool UpdateCandidates(string text) => Fill(string.IsNullOrEmpty(text) ? WordAtCaret() : text, false);

    private bool Fill(string word, bool all)
    {
        VBEHelper.EditorState.LastToken = word;
        var candidates = ProjectState.GetSnapshot().InputItems.Concat(ExcelHelper.InputList)
            .Where(i => word.Length == 0 ? all : i.GetName().StartsWith(word, StringComparison.OrdinalIgnoreCase) || i.GetSearchKey().StartsWith(word, StringComparison.OrdinalIgnoreCase))
            .GroupBy(i => i.GetName()).Select(g => g.First()).ToList();
        list.BeginUpdate();
        list.Items.Clear();
        foreach (var item in candidates) list.Items.Add(item);
        list.EndUpdate();
        if (list.Items.Count > 0) list.SelectedIndex = 0;
        return list.Items.Count > 0;
    }

    internal void MoveOffscreen() => Location = new Point(-10000, -10000);

    internal void UpdateDetail()
    {
        detail.Visible = true;
        detail.Text = (list.SelectedItem as ExcelHelper.InputItem)?.remark ?? string.Empty;
    }

    /// <summary>A key while the panel is open: arrows move, Return or Tab chooses, Escape closes; those keys stop here.</summary>
    internal void HandlePanelKey(Keys key)
    {
        switch (key)
        {
            case Keys.Down:
                if (list.SelectedIndex < list.Items.Count - 1) list.SelectedIndex++;
                break;
            case Keys.Up:
                if (list.SelectedIndex > 0) list.SelectedIndex--;
                break;
            case Keys.Return:
            case Keys.Tab:
                Choose();
                break;
            case Keys.Escape:
                Hide();
                break;
            default:
                SetLastKey(key);
                if (!UpdateCandidates(string.Empty)) Hide();
                return;
        }
        HookManager.Instance.bKillKey = true;
    }

    /// <summary>Pins the panel open, or lets it close on the next click again.</summary>
    internal void TogglePinned() => pinned = !pinned;

    /// <summary>Writes the chosen candidate in place of the word before the caret; what follows the word stays, the caret too.</summary>
    private void Choose()
    {
        if (!(list.SelectedItem is ExcelHelper.InputItem item)) return;
        var pane = VBEHelper.GetInstance(null).GetActiveCodePane();
        VBEHelper.SelectionState.Refresh();
        int line = VBEHelper.SelectionState.EndLine, column = VBEHelper.SelectionState.EndColumn;
        string text = pane.CodeModule[line, 1];
        string before = text.Substring(0, Math.Min(column - 1, text.Length));
        // The panel opened on a word; the Space that opened it, and letters since, have gone on to the editor.
        string word = string.IsNullOrEmpty(VBEHelper.EditorState.LastToken) ? string.Empty : LastWord(before.TrimEnd());
        int end = word.Length == 0 ? before.Length : before.TrimEnd().Length, start = end - word.Length;
        string content = item.GetContent();
        pane.CodeModule.ReplaceLine(line, text.Substring(0, start) + content + text.Substring(end));
        int caret = start + content.Replace("\r\n", "\n").Split('\n')[0].Length + before.Length - end + 1;
        pane.SetSelection(line, caret, line, caret);
        Hide();
    }
}

/// <summary>The project's references, for adding and removing them.</summary>
internal sealed class ReferenceSelectorForm : Form
{
    private readonly ListBox list = new ListBox { Dock = DockStyle.Fill };

    internal int openCount = 1;

    public ReferenceSelectorForm()
    {
        Text = "引用管理器";
        Size = new Size(480, 360);
        Controls.Add(list);
    }

    /// <summary>Lists the active project's references: name, description and file.</summary>
    internal void LoadReferences()
    {
        list.Items.Clear();
        foreach (Reference reference in VBEHelper.GetInstance(null).GetActiveVBProject().References)
        {
            list.Items.Add(reference.Name + " - " + reference.Description + " (" + reference.FullPath + ")");
        }
    }
}

/// <summary>The add-in's settings, each a check box bound to its INI entry.</summary>
internal sealed class OptionsForm : Form
{
    private readonly TabControl tabs = new TabControl { Dock = DockStyle.Fill };

    public OptionsForm()
    {
        Text = "配置项目";
        Size = new Size(420, 420);
        Controls.Add(tabs);
    }

    /// <summary>Builds a tab of the editing settings, each box saving as it changes.</summary>
    internal void InitializeLayout()
    {
        var settings = AppContext.GetInstance().Settings;
        var page = new TabPage("编辑");
        var panel = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown };
        page.Controls.Add(panel);
        var entries = new (string, AppSettings.IniSetting<bool>)[]
        {
            ("中文标点转英文", settings.ConvertChinesePunctuation()), ("自动补全引号", settings.AutoCloseQuotes()),
            ("自动补全括号", settings.AutoCloseParentheses()), ("自动补全方括号", settings.AutoCloseBrackets()),
            ("& 变续行符", settings.AutoLineContinuation()), ("智能 Tab", settings.SmartTab()),
            ("整行复制剪切", settings.WholeLineCopyCut()), ("空格打开提示", settings.SpaceTriggersPanel()),
            ("显示行号", settings.ShowLineNumbers())
        };
        foreach (var (caption, setting) in entries)
        {
            var box = new CheckBox { Text = caption, AutoSize = true, Checked = setting.IsEnabled() };
            box.CheckedChanged += (s, e) => setting.SetEnabled(box.Checked);
            panel.Controls.Add(box);
        }
        tabs.TabPages.Add(page);
        tabs.TabPages.Add(new TabPage("列表"));
    }

    internal void SelectListTab() => tabs.SelectedIndex = tabs.TabPages.Count - 1;
}

/// <summary>
/// Watches which code window of the editor is active and hands each new one to the keystroke
/// handler, which subclasses it.
/// </summary>
internal sealed class WindowWatcher
{
    private readonly Timer timer = new Timer { Interval = 500 };
    private CodePane lastPane;

    internal void StartWatching()
    {
        timer.Tick += (s, e) => Check();
        timer.Start();
    }

    internal void StopWatching() => timer.Stop();

    private void Check()
    {
        var pane = VBEHelper.GetInstance(null)?.GetActiveCodePane();
        if (pane == null || pane == lastPane) return;
        lastPane = pane;
        try
        {
            KeyboardHookHandler.Unhook(new IntPtr(pane.Window.HWnd));
        }
        catch (Exception e)
        {
            FastLogAsync.Log.Info(e.ToString());
        }
    }
}

/// <summary>The mouse events of one window (the editor's) and the windows in it, while started and enabled.</summary>
internal sealed class MouseHook
{
    private MouseEventHandler handler;
    private bool running;
    private bool enabled = true;

    internal MouseHook(IntPtr hwnd)
    {
        Hook(Control.FromHandle(hwnd) ?? throw new ArgumentException("No window with this handle in this process."));
    }

    private void Hook(Control control)
    {
        control.MouseDown += OnMouse;
        control.ControlAdded += (s, e) => Hook(e.Control);
        foreach (Control child in control.Controls) Hook(child);
    }

    internal void Start(MouseEventHandler onMouse)
    {
        handler = onMouse;
        Start();
    }

    internal void Start() => running = true;

    internal void Stop() => running = false;

    internal void SetEnabled(bool value) => enabled = value;

    private void OnMouse(object sender, MouseEventArgs e)
    {
        if (running && enabled) handler?.Invoke(sender, e);
    }
}

/// <summary>Indents VBA code by its blocks.</summary>
internal sealed class VBAIndenter
{
    internal static readonly VBAIndenter Instance = new VBAIndenter();

    private Microsoft.Vbe.Interop.VBE vbe;
    private string indentUnit = "    ";
    private Regex opens = new Regex(@"^(((Public|Private|Friend)\s+)?(Static\s+)?(Sub|Function|Property)\s|If\b.*\bThen\s*('.*)?$|For\b|Do\b|While\b|Select\s+Case\b|With\b|(Public\s+|Private\s+)?(Type|Enum)\s)", RegexOptions.IgnoreCase);
    private Regex closes = new Regex(@"^(End\s+(Sub|Function|Property|If|Select|With|Type|Enum)\b|Next\b|Loop\b|Wend\b)", RegexOptions.IgnoreCase);
    private Regex middles = new Regex(@"^(Else\b|ElseIf\b|Case\b)", RegexOptions.IgnoreCase);

    /// <summary>Takes the editor, and the settings' indent unit and block words when they are given.</summary>
    internal void Init(Microsoft.Vbe.Interop.VBE editor, string unit, string openWords, string closeWords)
    {
        vbe = editor;
        if (!string.IsNullOrEmpty(unit) && unit.Trim().Length == 0) indentUnit = unit;
    }

    /// <summary>The lines indented one unit per open block.</summary>
    internal List<string> Indent(List<string> lines)
    {
        var result = new List<string>();
        int depth = 0, selectDepth = 0;
        foreach (string raw in lines)
        {
            string text = raw.Trim();
            if (closes.IsMatch(text))
            {
                depth = Math.Max(depth - (Regex.IsMatch(text, @"^End\s+Select", RegexOptions.IgnoreCase) && selectDepth-- > 0 ? 2 : 1), 0);
            }
            bool middle = middles.IsMatch(text);
            int level = middle ? Math.Max(depth - 1, 0) : depth;
            result.Add(text.Length == 0 ? string.Empty : string.Concat(Enumerable.Repeat(indentUnit, level)) + text);
            if (opens.IsMatch(text) && !text.StartsWith("'"))
            {
                depth++;
                if (Regex.IsMatch(text, @"^Select\s+Case", RegexOptions.IgnoreCase)) { depth++; selectDepth++; }
            }
        }
        return result;
    }
}

/// <summary>Small services of the system: timed messages and clearing old files.</summary>
internal static class SystemHelper
{
    /// <summary>Shows a message that closes by itself after the given milliseconds.</summary>
    internal static void ShowTimedMessage(IntPtr owner, string text, string caption, int type, int language, int milliseconds)
    {
        var form = new Form { Text = caption, Size = new Size(360, 140), StartPosition = FormStartPosition.CenterScreen, TopMost = true, ShowInTaskbar = false };
        form.Controls.Add(new Label { Text = text, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
        var timer = new Timer { Interval = Math.Max(milliseconds, 1) };
        timer.Tick += (s, e) => { timer.Dispose(); form.Close(); };
        form.Shown += (s, e) => timer.Start();
        form.Show();
    }

    /// <summary>Deletes the folder's files older than the days given, keeping at least the newest count of them.</summary>
    internal static void DeleteOldFiles(string directory, int days, int keep)
    {
        if (string.IsNullOrEmpty(directory) || !Directory.Exists(directory)) return;
        var files = new DirectoryInfo(directory).GetFiles().OrderByDescending(f => f.LastWriteTime).ToList();
        foreach (var file in files.Skip(keep).Where(f => f.LastWriteTime < DateTime.Now.AddDays(-days)))
        {
            try
            {
                file.Delete();
            }
            catch (IOException)
            {
            }
        }
    }
}
