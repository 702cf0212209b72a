/*
 * Reads the active VBA project's modules and procedures and keeps the completion candidates built
 * from them. GetSnapshot builds a ProjectSnapshot on first use and replaces it whenever the active
 * project's name no longer matches the cached one. Each ProjectSnapshot walks the project's
 * components and wraps every code module in a ModuleInfo, which parses that module's procedures
 * into builders. It then collects one input item per procedure. ScanContext.Rebuild copies those
 * items and maps each item's name to its position. ResetScan clears the current text, replaces the
 * snapshot and then rebuilds the scan.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using VBACodeAssistantPro;

static partial class ProjectState
{
    internal static string ProjectName = null;
    private static ProjectSnapshot snapshot = null;
    internal static ScanContext CurrentScan = new ScanContext();
    internal static bool NeedsRefresh = true;
    /// <summary>
    /// The project-name check uses ordinal string comparison. On a mismatch, NeedsRefresh is set
    /// and the watcher's Excel state is refreshed only after the new snapshot has been assigned.
    /// </summary>
    internal static ProjectSnapshot GetSnapshot()
    {
        if (snapshot == null)
        {
            snapshot = new ProjectSnapshot();
        }
        else if (snapshot.ProjectName != VBEHelper.GetInstance(null).VBProjectName())
        {
            // Failures while releasing are swallowed, so a new snapshot is still built.
            try
            {
                snapshot.Release();
                snapshot = null;
            }
            catch (Exception ex)
            {
            }
            NeedsRefresh = true;
            snapshot = new ProjectSnapshot();
            VbeProjectWatcher.ExcelState.Refresh();
        }
        return snapshot;
    }
    /// <summary>
    /// Both fields are left null. The next GetSnapshot creates a fresh snapshot, but CurrentScan
    /// stays null until something assigns it again.
    /// </summary>
    internal static void ResetAll()
    {
        // When snapshot is already null, the resulting exception is caught here.
        try
        {
            snapshot.Release();
        }
        catch (Exception exx)
        {
        }
        CurrentScan = null;
        snapshot = null;

    }
    /// <summary>
    /// Builds a new snapshot every time, whatever the project name is.
    /// </summary>
    internal static void ResetSnapshot()
    {
        try
        {
            snapshot.Release();
        }
        catch (Exception)
        {
        }
        snapshot = new ProjectSnapshot();
    }
    internal static List<VBACodeAssistantPro.ExcelHelper.InputItem> GetInputItems()
    {
        // Returns the list itself. A list obtained earlier keeps its old contents after Rebuild
        // swaps in a new one.
        return CurrentScan.Items;
    }
    internal static void ResetScan()
    {
        // Rebuild copies CurrentText into PreviousText, so after a reset PreviousText ends up
        // empty.
        CurrentScan.CurrentText = string.Empty;
        try
        {
            // This order is required: Rebuild reads GetSnapshot(), so the snapshot must be
            // replaced first for the new items to show up.
            ResetSnapshot();
            CurrentScan.Rebuild();
        }
        catch (Exception)
        {
        }
    }

    internal sealed partial class ProjectSnapshot
    {
        internal Dictionary<string, ModuleInfo> ModulesByName = new Dictionary<string, ModuleInfo>();
        internal List<VBACodeAssistantPro.ExcelHelper.InputItem> InputItems = new List<VBACodeAssistantPro.ExcelHelper.InputItem>();
        internal string ProjectName = string.Empty;
        bool released;

        /// <summary>Lets go of the modules read; a released snapshot is empty.</summary>
        internal void Release()
        {
            released = true;
            ModulesByName.Clear();
            InputItems.Clear();
        }

        internal ProjectSnapshot()
        {
            // GetSnapshot compares against this name to decide whether the cache is stale.
            ProjectName = VBEHelper.GetInstance(null).VBProjectName();

            ModulesByName = new Dictionary<string, ModuleInfo>();
            foreach (Microsoft.Vbe.Interop.VBComponent com in VBEHelper.GetInstance(null).GetActiveVBProject().VBComponents)
            {
                // Components without a code module are skipped, but their COM reference is still
                // released below.
                if (com.CodeModule != null)
                {
                    var moduleInfo = new ModuleInfo(com.CodeModule, this);
                    // Add throws if two components share a module name, which ends the
                    // constructor.
                    ModulesByName.Add(com.CodeModule.Name, moduleInfo);

                    foreach (var procedure in moduleInfo.Procedures.Values)
                    {
                        InputItems.Add(procedure.CreateInputItem());
                    }
                }
                Marshal.ReleaseComObject(com);
            }
        }

    }
    internal sealed partial class ScanContext
    {
        internal string CurrentText = null;
        internal string PreviousText = null;
        int lastIndex;
        VBEHelper.ProcInfo lastProcInfo;
        internal List<VBACodeAssistantPro.ExcelHelper.InputItem> Items = new List<VBACodeAssistantPro.ExcelHelper.InputItem>();
        Dictionary<string, int> indexMap = new Dictionary<string, int>();
        public ScanContext()
        {
        }

        /// <summary>Takes the candidates anew from the active project's snapshot.</summary>
        internal void Rebuild()
        {
            PreviousText = CurrentText;
            lastIndex = 0;
            lastProcInfo = null;
            // This is a copy, so releasing the snapshot later, which clears its InputItems, does
            // not empty Items.
            Items = new List<VBACodeAssistantPro.ExcelHelper.InputItem>(GetSnapshot().InputItems);
            indexMap = new Dictionary<string, int>();
            for (int i = 0; i < Items.Count; i++)
            {
                // For repeated names the later index wins. For example, two items named Foo at
                // positions 2 and 5 map to 5.
                indexMap[Items[i].GetName()] = i;
            }
        }
    }
    internal sealed partial class ModuleInfo
    {
        internal ProjectSnapshot Owner = null;
        int currentLine = -1;
        internal string ModuleName = null;
        internal Dictionary<string, InputItemBuilder> Procedures = new Dictionary<string, InputItemBuilder>();
        internal Dictionary<string, InputItemBuilder> ProcedureIndex = new Dictionary<string, InputItemBuilder>();
        internal List<VBACodeAssistantPro.ExcelHelper.InputItem> ExportItems = new List<VBACodeAssistantPro.ExcelHelper.InputItem>();
        internal string Source = null;
        internal VBEHelper.ScopeKind Kind;
        Microsoft.Vbe.Interop.CodeModule codeModule = null;
        bool parsed = false;
        internal ModuleInfo(Microsoft.Vbe.Interop.CodeModule b, ProjectSnapshot e)
        {
            if (codeModule != null)
            {
                Marshal.ReleaseComObject(codeModule);
            }
            Owner = e;
            codeModule = b;
            ModuleName = codeModule.Name;
            // Component types not listed here leave Kind at its default value.
            switch (codeModule.Parent.Type)
            {
                case Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule:
                    Kind = VBEHelper.ScopeKind.StdModule;
                    break;
                case Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_ClassModule:
                    Kind = VBEHelper.ScopeKind.ClassModule;
                    break;
                case Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_MSForm:
                    Kind = VBEHelper.ScopeKind.Form;
                    break;
            }
            // Parsing runs inside the constructor, so Procedures is filled before ProjectSnapshot
            // iterates it.
            ParseProcedures();
            Marshal.ReleaseComObject(b);
            b = null;
        }

        /// <summary>Reads the module's procedures, each as a suggestion, public ones also for other modules.</summary>
        internal void ParseProcedures()
        {
            Source = codeModule.CountOfLines > 0 ? codeModule[1, codeModule.CountOfLines] : string.Empty;
            foreach (var proc in VBEHelper.GetInstance(null).getProcDic(codeModule).Values)
            {
                currentLine = proc.StartLine;
                var builder = new InputItemBuilder();
                builder.ItemIndex = Procedures.Count;
                builder.Component = VBEHelper.HeaderKind.Procedure;
                builder.ProjectItem = Kind;
                // Stores only one line, the one at StartLine. The Private test below relies on it.
                builder.CodeBody = codeModule[proc.StartLine, 1];
                builder.ItemName = proc.Name;
                builder.ModuleName = ModuleName;
                Procedures[proc.Name] = builder;
                // The lowercased key allows case-insensitive lookup. Names differing only in case
                // end up pointing at the last one parsed.
                ProcedureIndex[proc.Name.ToLowerInvariant()] = builder;
                // Only standard modules export procedures. A first line such as "  private Sub X"
                // is excluded, while "Sub Z" or "Public Sub Y" is exported.
                if (Kind == VBEHelper.ScopeKind.StdModule && !builder.CodeBody.TrimStart().StartsWith("Private", StringComparison.OrdinalIgnoreCase))
                {
                    ExportItems.Add(builder.CreateInputItem());
                }
            }
            parsed = true;
        }

    }

}
