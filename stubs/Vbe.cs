// Stand-in for the VBA editor's object model (Microsoft.Vbe.Interop) and the UserForm designer's
// controls: no VBA editor runs on this machine. Projects hold components whose code is kept as
// lines; Export writes a real module file and Import reads one. Only the members the project calls
// are here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text.RegularExpressions;
using Microsoft.Office.Core;

namespace Microsoft.Vbe.Interop
{
    public enum vbext_ComponentType { vbext_ct_StdModule = 1, vbext_ct_ClassModule = 2, vbext_ct_MSForm = 3, vbext_ct_Document = 100 }
    public enum vbext_ProcKind { vbext_pk_Proc = 0, vbext_pk_Let = 1, vbext_pk_Set = 2, vbext_pk_Get = 3 }
    public enum vbext_ProjectProtection { vbext_pp_locked = 1 }
    public enum vbext_WindowType { vbext_wt_CodeWindow = 0, vbext_wt_ToolWindow = 15, vbext_wt_MainWindow = 100 }

    [ComImport, Guid("0002E116-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _dispVBComponentsEvents
    {
        void ItemAdded(VBComponent VBComponent);
        void ItemRemoved(VBComponent VBComponent);
        void ItemSelected(VBComponent VBComponent);
        void ItemActivated(VBComponent VBComponent);
    }

    [ComImport, Guid("0002E103-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _dispVBProjectsEvents
    {
        void ItemAdded(VBProject VBProject);
        void ItemRemoved(VBProject VBProject);
        void ItemActivated(VBProject VBProject);
    }

    [ComImport, Guid("0002E131-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _dispCommandBarControlEvents
    {
        void Click(object CommandBarControl, ref bool handled, ref bool CancelDefault);
    }

    public delegate void _dispCommandBarControlEvents_ClickEventHandler(object CommandBarControl, ref bool handled, ref bool CancelDefault);

    public class VBE
    {
        public VBE()
        {
            VBProjects = new VBProjects(this);
            Windows = new Windows(this);
            MainWindow = new Window(this, "Microsoft Visual Basic for Applications", vbext_WindowType.vbext_wt_MainWindow);
            Events = new Events();
            var menuBar = CommandBars.Add("Menu Bar", MsoBarPosition.msoBarTop, true, false);
            foreach (var caption in new[] { "&File", "&Edit", "&View", "&Insert", "F&ormat", "&Debug", "&Run", "&Tools", "&Add-Ins", "&Window", "&Help" })
                menuBar.Controls.Add(MsoControlType.msoControlPopup).Caption = caption;
            CommandBars.Add("Code Window", MsoBarPosition.msoBarPopup, false, false);
            CommandBars.Add("Immediate Window", MsoBarPosition.msoBarPopup, false, false);
        }

        public VBProjects VBProjects { get; }
        public VBProject ActiveVBProject { get; set; }
        public CodePane ActiveCodePane { get; set; }
        public VBComponent SelectedVBComponent { get; set; }
        public Window MainWindow { get; }
        public Windows Windows { get; }
        public CommandBars CommandBars { get; } = new CommandBars();
        public Events Events { get; }
        public AddIns Addins { get; } = new AddIns();
    }

    /// <summary>The editor's event sources: one per command-bar control, raising Click when it is clicked.</summary>
    public class Events
    {
        readonly Dictionary<CommandBarControl, CommandBarEvents> sources = new Dictionary<CommandBarControl, CommandBarEvents>();

        public CommandBarEvents get_CommandBarEvents(object CommandBarControl)
        {
            var control = (CommandBarControl)CommandBarControl;
            if (!sources.TryGetValue(control, out var events))
            {
                sources[control] = events = new CommandBarEvents();
                if (control is CommandBarButton button) button.Clicked += c => events.Raise(c);
            }
            return events;
        }
    }

    public class CommandBarEvents
    {
        public event _dispCommandBarControlEvents_ClickEventHandler Click;

        internal void Raise(object control)
        {
            bool handled = false, cancel = false;
            Click?.Invoke(control, ref handled, ref cancel);
        }
    }

    public class AddIn
    {
        public string ProgId { get; set; }
        public string Description { get; set; }
        public bool Connect { get; set; }
        public object Object { get; set; }
    }

    public class AddIns : IEnumerable
    {
        readonly List<AddIn> list = new List<AddIn>();
        public int Count => list.Count;
        public AddIn Item(object index) => index is string progId ? list.First(a => a.ProgId == progId) : list[Convert.ToInt32(index) - 1];
        public AddIn Add(string progId, string description) { var a = new AddIn { ProgId = progId, Description = description }; list.Add(a); return a; }
        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    /// <summary>An editor window, shown as a form of its own.</summary>
    public class Window
    {
        readonly VBE vbe;
        internal System.Windows.Forms.Form Form;
        internal CodePane Pane;

        internal Window(VBE vbe, string caption, vbext_WindowType type)
        {
            this.vbe = vbe;
            Caption = caption;
            Type = type;
        }

        public string Caption { get; set; }
        public vbext_WindowType Type { get; }

        System.Windows.Forms.Form EnsureForm()
        {
            if (Form == null || Form.IsDisposed)
            {
                Form = Type == vbext_WindowType.vbext_wt_MainWindow ? new EditorForm(vbe) { Text = Caption } : new System.Windows.Forms.Form { Text = Caption };
                Pane?.RegisterWindow(Form);
            }
            return Form;
        }

        public int HWnd => EnsureForm().Handle.ToInt32();

        public bool Visible
        {
            get => Form != null && !Form.IsDisposed && Form.Visible;
            set { if (value) EnsureForm().Show(); else Form?.Hide(); }
        }

        public void SetFocus()
        {
            Visible = true;
            Form.Activate();
            User32.stub_set_foreground(Form.Handle);
        }

    }

    public class Windows
    {
        readonly VBE vbe;
        readonly List<Window> list = new List<Window>();
        internal Windows(VBE vbe) { this.vbe = vbe; }

        public int Count => list.Count;

        /// <summary>Creates a dockable tool window holding a new control of the ProgId's class.</summary>
        public Window CreateToolWindow(AddIn AddInInst, string ProgId, string Caption, string GuidPosition, ref object DocObj)
        {
            var type = AppDomain.CurrentDomain.GetAssemblies().SelectMany(a => { try { return a.GetTypes(); } catch (System.Reflection.ReflectionTypeLoadException e) { return e.Types.Where(t => t != null).ToArray(); } })
                .First(t => t.GetCustomAttributes(typeof(ProgIdAttribute), false).Cast<ProgIdAttribute>().Any(p => p.Value == ProgId) || t.FullName == ProgId);
            var control = (System.Windows.Forms.Control)Activator.CreateInstance(type);
            var window = new Window(vbe, Caption, vbext_WindowType.vbext_wt_ToolWindow);
            window.Form = new System.Windows.Forms.Form { Text = Caption, Width = 300, Height = 500 };
            control.Dock = System.Windows.Forms.DockStyle.Fill;
            window.Form.Controls.Add(control);
            list.Add(window);
            DocObj = control;
            return window;
        }
    }

    /// <summary>The connection points of an event source, as COM's IConnectionPointContainer gives them.</summary>
    internal class EventSource<TSink> : IConnectionPoint where TSink : class
    {
        readonly IConnectionPointContainer container;
        readonly Dictionary<int, TSink> sinks = new Dictionary<int, TSink>();
        int next = 1;

        internal EventSource(IConnectionPointContainer container) { this.container = container; }

        internal void Raise(Action<TSink> call)
        {
            foreach (var sink in sinks.Values.ToList()) call(sink);
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            pdwCookie = next++;
            sinks[pdwCookie] = (TSink)pUnkSink;
        }

        public void Unadvise(int dwCookie) => sinks.Remove(dwCookie);
        public void GetConnectionInterface(out Guid pIID) => pIID = typeof(TSink).GUID;
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => ppCPC = container;
        public void EnumConnections(out IEnumConnections ppEnum) => throw new NotSupportedException();
    }

    public class VBProjects : IEnumerable, IConnectionPointContainer
    {
        internal readonly EventSource<_dispVBProjectsEvents> Source;

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) => ppCP = riid == typeof(_dispVBProjectsEvents).GUID ? Source : throw new COMException("No such interface", unchecked((int)0x80040200));
        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotSupportedException();

        readonly List<VBProject> list = new List<VBProject>();
        internal VBProjects(VBE vbe) { VBE = vbe; Source = new EventSource<_dispVBProjectsEvents>(this); }

        public VBE VBE { get; }

        /// <summary>The host adds a project for each document it opens.</summary>
        public VBProject Add(string name, string fileName)
        {
            var project = new VBProject(VBE, name, fileName);
            list.Add(project);
            VBE.ActiveVBProject = project;
            Source.Raise(s => s.ItemAdded(project));
            Source.Raise(s => s.ItemActivated(project));
            return project;
        }

        public void Remove(VBProject project)
        {
            list.Remove(project);
            if (VBE.ActiveVBProject == project) VBE.ActiveVBProject = list.LastOrDefault();
            Source.Raise(s => s.ItemRemoved(project));
        }
        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class VBProject
    {
        internal VBProject(VBE vbe, string name, string fileName)
        {
            VBE = vbe;
            Name = name;
            FileName = fileName;
            VBComponents = new VBComponents(this);
        }

        public VBE VBE { get; }
        public string Name { get; set; }
        public string FileName { get; internal set; }
        public VBComponents VBComponents { get; }
        public vbext_ProjectProtection Protection { get; set; }
        public References References { get; } = new References();
    }

    public class Reference
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string FullPath { get; set; }
        public string Guid { get; set; }
        public bool BuiltIn { get; set; }
    }

    public class References : IEnumerable
    {
        readonly List<Reference> list = new List<Reference>();

        /// <summary>The host adds its built-in libraries; the user adds others.</summary>
        public Reference Add(Reference reference) { list.Add(reference); return reference; }

        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class VBComponents : IEnumerable, IConnectionPointContainer
    {
        readonly List<VBComponent> list = new List<VBComponent>();
        internal readonly EventSource<_dispVBComponentsEvents> Source;
        internal VBComponents(VBProject parent) { Parent = parent; Source = new EventSource<_dispVBComponentsEvents>(this); }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) => ppCP = riid == typeof(_dispVBComponentsEvents).GUID ? Source : throw new COMException("No such interface", unchecked((int)0x80040200));
        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotSupportedException();

        public VBProject Parent { get; }
        public int Count => list.Count;

        public VBComponent Item(object index) => index is string name
            ? list.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw new IndexOutOfRangeException("Subscript out of range")
            : list[Convert.ToInt32(index) - 1];

        public VBComponent Add(vbext_ComponentType ComponentType) => Add(ComponentType, null);

        /// <summary>Adds a component; a name that is taken, or none, gets the next free number.</summary>
        public VBComponent Add(vbext_ComponentType type, string name)
        {
            var stem = name ?? (type == vbext_ComponentType.vbext_ct_StdModule ? "Module" : type == vbext_ComponentType.vbext_ct_MSForm ? "UserForm" : "Class");
            var free = name;
            for (int n = 1; free == null || list.Any(c => string.Equals(c.Name, free, StringComparison.OrdinalIgnoreCase)); n++) free = stem + n;
            var component = new VBComponent(this, free, type);
            list.Add(component);
            Source.Raise(sink => sink.ItemAdded(component));
            return component;
        }

        static readonly Regex nameLine = new Regex("^Attribute VB_Name = \"(.*)\"");

        /// <summary>Reads an exported module file (.bas, .cls, .frm) into a new component.</summary>
        public VBComponent Import(string FileName)
        {
            var lines = File.ReadAllLines(FileName).ToList();
            var ext = Path.GetExtension(FileName).ToLowerInvariant();
            var type = ext == ".bas" ? vbext_ComponentType.vbext_ct_StdModule : ext == ".frm" ? vbext_ComponentType.vbext_ct_MSForm : vbext_ComponentType.vbext_ct_ClassModule;
            var name = lines.Select(l => nameLine.Match(l)).Where(m => m.Success).Select(m => m.Groups[1].Value).FirstOrDefault() ?? Path.GetFileNameWithoutExtension(FileName);
            int header = lines.FindLastIndex(l => l.StartsWith("Attribute VB_", StringComparison.Ordinal)) + 1;
            var component = Add(type, name);
            component.CodeModule.AddFromString(string.Join("\r\n", lines.Skip(header)));
            return component;
        }

        public void Remove(VBComponent VBComponent)
        {
            list.Remove(VBComponent);
            Source.Raise(sink => sink.ItemRemoved(VBComponent));
        }
        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class Property
    {
        public object Value { get; set; }
    }

    public class VBComponent
    {
        readonly Dictionary<string, Property> properties = new Dictionary<string, Property>(StringComparer.OrdinalIgnoreCase);

        internal VBComponent(VBComponents collection, string name, vbext_ComponentType type)
        {
            Collection = collection;
            Name = name;
            Type = type;
            CodeModule = new CodeModule(this);
            if (type == vbext_ComponentType.vbext_ct_MSForm) Designer = new MSForms.UserForm();
        }

        public VBComponents Collection { get; }
        public string Name { get; set; }

        /// <summary>Opens the component's code window and makes it the active one, as a double click does.</summary>
        public void Activate()
        {
            var vbe = Collection.Parent.VBE;
            vbe.ActiveVBProject = Collection.Parent;
            vbe.SelectedVBComponent = this;
            CodeModule.CodePane.Show();
            Collection.Source.Raise(sink => sink.ItemSelected(this));
            Collection.Source.Raise(sink => sink.ItemActivated(this));
        }
        public vbext_ComponentType Type { get; }
        public CodeModule CodeModule { get; }
        /// <summary>The form designer of a UserForm; null for other components.</summary>
        public object Designer { get; }

        public Property Properties(object index)
        {
            var key = Convert.ToString(index);
            if (!properties.TryGetValue(key, out var p)) properties[key] = p = new Property();
            return p;
        }

        /// <summary>Writes the component as the VBA editor exports it: a header, the name attribute, then the code.</summary>
        public void Export(string FileName)
        {
            var head = new List<string>();
            if (Type == vbext_ComponentType.vbext_ct_MSForm)
                head.AddRange(new[] { "VERSION 5.00", "Begin {C62A69F0-16DC-11CE-9E98-00AA00574A4F} " + Name, "   Caption = \"" + Name + "\"", "End" });
            else if (Type != vbext_ComponentType.vbext_ct_StdModule)
                head.AddRange(new[] { "VERSION 1.0 CLASS", "BEGIN", "  MultiUse = -1  'True", "END" });
            head.Add("Attribute VB_Name = \"" + Name + "\"");
            File.WriteAllLines(FileName, head.Concat(CodeModule.AllLines));
        }
    }

    public partial class CodeModule
    {
        internal readonly List<string> AllLines = new List<string>();

        internal CodeModule(VBComponent parent)
        {
            Parent = parent;
            CodePane = new CodePane(this);
        }

        public VBComponent Parent { get; }
        public string Name => Parent.Name;
        public VBE VBE => Parent.Collection.Parent.VBE;
        public CodePane CodePane { get; }
        public int CountOfLines => AllLines.Count;

        /// <summary>Lines(StartLine, Count): the lines joined by CR LF.</summary>
        [IndexerName("Lines")]
        public string this[int StartLine, int Count] => string.Join("\r\n", AllLines.Skip(StartLine - 1).Take(Count));

        public void AddFromString(string String) => AllLines.AddRange(Split(String));
        public void InsertLines(int Line, string String) => AllLines.InsertRange(Line - 1, Split(String));
        public void DeleteLines(int StartLine, int Count = 1) => AllLines.RemoveRange(StartLine - 1, Count);
        public void ReplaceLine(int Line, string String)
        {
            AllLines.RemoveAt(Line - 1);
            AllLines.InsertRange(Line - 1, Split(String));
        }

        static readonly Regex procLine = new Regex(@"^\s*(?:(?:Public|Private|Friend)\s+)?(?:Static\s+)?(Sub|Function|Property\s+(Get|Let|Set))\s+([\w\u4e00-\u9fa5]+)", RegexOptions.IgnoreCase);
        static readonly Regex procEnd = new Regex(@"^\s*End\s+(Sub|Function|Property)\b", RegexOptions.IgnoreCase);

        /// <summary>Each procedure: name, kind, declaration line and last line.</summary>
        IEnumerable<(string name, vbext_ProcKind kind, int body, int end)> Procedures()
        {
            for (int i = 0; i < AllLines.Count; i++)
            {
                var m = procLine.Match(AllLines[i]);
                if (!m.Success) continue;
                var kind = !m.Groups[2].Success ? vbext_ProcKind.vbext_pk_Proc
                    : m.Groups[2].Value.Equals("Get", StringComparison.OrdinalIgnoreCase) ? vbext_ProcKind.vbext_pk_Get
                    : m.Groups[2].Value.Equals("Let", StringComparison.OrdinalIgnoreCase) ? vbext_ProcKind.vbext_pk_Let : vbext_ProcKind.vbext_pk_Set;
                int end = i;
                while (end < AllLines.Count - 1 && !procEnd.IsMatch(AllLines[end])) end++;
                yield return (m.Groups[3].Value, kind, i + 1, end + 1);
                i = end;
            }
        }

        /// <summary>A procedure starts with the blank and comment lines just above it.</summary>
        (string name, vbext_ProcKind kind, int start, int body, int end)? Find(Func<(string name, vbext_ProcKind kind, int start, int body, int end), bool> match)
        {
            int previousEnd = 0;
            foreach (var p in Procedures())
            {
                int start = p.body;
                while (start - 1 > previousEnd && (AllLines[start - 2].Trim().Length == 0 || AllLines[start - 2].TrimStart().StartsWith("'"))) start--;
                var found = (p.name, p.kind, start, p.body, p.end);
                if (match(found)) return found;
                previousEnd = p.end;
            }
            return null;
        }

        public string get_ProcOfLine(int Line, out vbext_ProcKind ProcKind)
        {
            var p = Find(q => Line >= q.start && Line <= q.end);
            ProcKind = p?.kind ?? vbext_ProcKind.vbext_pk_Proc;
            return p?.name;
        }

        public int get_ProcStartLine(string ProcName, vbext_ProcKind ProcKind) => Proc(ProcName, ProcKind).start;
        public int get_ProcBodyLine(string ProcName, vbext_ProcKind ProcKind) => Proc(ProcName, ProcKind).body;
        public int get_ProcCountLines(string ProcName, vbext_ProcKind ProcKind) { var p = Proc(ProcName, ProcKind); return p.end - p.start + 1; }

        (string name, vbext_ProcKind kind, int start, int body, int end) Proc(string name, vbext_ProcKind kind)
            => Find(q => string.Equals(q.name, name, StringComparison.OrdinalIgnoreCase) && q.kind == kind) ?? throw new ArgumentException("Sub or Function not defined");

        static IEnumerable<string> Split(string text) => text.Replace("\r\n", "\n").Replace('\r', '\n').Split('\n');
    }

    public partial class CodePane
    {
        int startLine = 1, startColumn = 1, endLine = 1, endColumn = 1;
        internal CodePane(CodeModule module) { CodeModule = module; }
        public CodeModule CodeModule { get; }
        public int TopLine { get; set; } = 1;
        public int CountOfVisibleLines { get; set; } = 40;
        public Window Window => window ?? (window = new Window(CodeModule.VBE, CodeModule.Parent.Collection.Parent.Name + " - " + CodeModule.Name + " (Code)", vbext_WindowType.vbext_wt_CodeWindow) { Pane = this });
        Window window;

        public void GetSelection(out int StartLine, out int StartColumn, out int EndLine, out int EndColumn)
        {
            StartLine = startLine; StartColumn = startColumn; EndLine = endLine; EndColumn = endColumn;
        }

        /// <summary>Selects from the start to the end position; the caret stands at the end.</summary>
        public void SetSelection(int StartLine, int StartColumn, int EndLine, int EndColumn)
        {
            startLine = StartLine; startColumn = StartColumn; endLine = EndLine; endColumn = EndColumn;
            if (EndLine < TopLine || EndLine >= TopLine + CountOfVisibleLines) TopLine = Math.Max(EndLine - CountOfVisibleLines / 2, 1);
            ShowCaret();
        }

        /// <summary>Makes this the active code pane of its editor.</summary>
        public void Show() => CodeModule.VBE.ActiveCodePane = this;
    }
}

namespace MSForms
{
    /// <summary>The designer of a UserForm: its controls and its own look.</summary>
    public class UserForm
    {
        public Controls Controls { get; } = new Controls();
        public bool HasTitleBar { get; set; }
    }

    public class Controls : IEnumerable
    {
        readonly List<Control> list = new List<Control>();

        /// <summary>Adds a control of the ProgId's class, such as "Forms.Label.1".</summary>
        public Control Add(string bstrProgID)
        {
            var control = new Control { Name = bstrProgID.Split('.')[1] + (list.Count + 1) };
            list.Add(control);
            return control;
        }

        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class Control
    {
        public string Name { get; set; }
        public string Caption { get; set; } = "";
        public double Left { get; set; }
        public double Top { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public int TextAlign { get; set; }
        public string FontName { get; set; }
        public double FontSize { get; set; }
        public int TabIndex { get; set; }
        public int BorderStyle { get; set; }
    }
}
