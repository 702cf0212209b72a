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
using System.Text.RegularExpressions;

namespace Microsoft.Vbe.Interop
{
    public enum vbext_ComponentType { vbext_ct_StdModule = 1, vbext_ct_ClassModule = 2, vbext_ct_MSForm = 3, vbext_ct_ActiveXDesigner = 11, vbext_ct_Document = 100 }

    public class VBE
    {
        public VBE() { VBProjects = new VBProjects(this); }
        public VBProjects VBProjects { get; }
        public VBProject ActiveVBProject { get; set; }
        public CodePane ActiveCodePane { get; set; }
    }

    public class VBProjects : IEnumerable
    {
        readonly List<VBProject> list = new List<VBProject>();
        internal VBProjects(VBE vbe) { VBE = vbe; }

        public VBE VBE { get; }
        public int Count => list.Count;
        public VBProject Item(object index) => index is string name ? list.First(p => p.Name == name) : list[Convert.ToInt32(index) - 1];

        /// <summary>The host adds a project for each document it opens.</summary>
        public VBProject Add(string name, string fileName)
        {
            var project = new VBProject(VBE, name, fileName);
            list.Add(project);
            VBE.ActiveVBProject = project;
            return project;
        }

        public void Remove(VBProject project) => list.Remove(project);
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
    }

    public class VBComponents : IEnumerable
    {
        readonly List<VBComponent> list = new List<VBComponent>();
        internal VBComponents(VBProject parent) { Parent = parent; }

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

        public void Remove(VBComponent VBComponent) => list.Remove(VBComponent);
        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class Property
    {
        public string Name { get; internal set; }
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
        public vbext_ComponentType Type { get; }
        public CodeModule CodeModule { get; }
        /// <summary>The form designer of a UserForm; null for other components.</summary>
        public object Designer { get; }

        public Property Properties(object index)
        {
            var key = Convert.ToString(index);
            if (!properties.TryGetValue(key, out var p)) properties[key] = p = new Property { Name = key };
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

    public class CodeModule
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

        static IEnumerable<string> Split(string text) => text.Replace("\r\n", "\n").Replace('\r', '\n').Split('\n');
    }

    public class CodePane
    {
        internal CodePane(CodeModule module) { CodeModule = module; }
        public CodeModule CodeModule { get; }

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
        public int Count => list.Count;

        /// <summary>Adds a control of the ProgId's class, such as "Forms.Label.1".</summary>
        public Control Add(string bstrProgID)
        {
            var control = new Control { ProgId = bstrProgID, Name = bstrProgID.Split('.')[1] + (list.Count + 1) };
            list.Add(control);
            return control;
        }

        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class Control
    {
        public string ProgId { get; internal set; }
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
