using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Vbe.Interop;
using OfficeOpenXml;
using VBACodeAssistantPro;
using ModuleKind = VBACodeAssistantPro.Extentions.ModuleKind;

namespace VBACodeAssistantPro.Extentions
{
    /// <summary>What the code compressor loads: the procedure at the caret, or a whole module of a kind.</summary>
    internal enum ModuleKind
    {
        CurrentProc,
        StdModule,
        ClassModule,
        FormModule
    }
}

/// <summary>
/// The code the compressor works on: where it was read from (the form's names) and how the
/// analyzer sees it (its names). Foldata() fills the analyzer's view; Foldata(text) writes a
/// result back over the lines that were read.
/// </summary>
internal sealed class CodeContext
{
    internal ModuleKind CodeMode;
    internal int CmpType;
    internal string SourceModName;
    internal CodeModule SourceCode;
    internal string SourceCodeSel = string.Empty;
    internal int StartLine1Based;
    internal int NumberOfLines;
    internal Dictionary<string, string> SourceCodeDict = new Dictionary<string, string>();

    internal E8VBAParser.ASTVBA Parser;
    internal string Code = string.Empty;
    internal int ComponentType;
    internal string ComponentName;
    internal string ProjectCode = string.Empty;
    internal Dictionary<string, string> ReservedNames = new Dictionary<string, string>();
    internal ProjectState.ModuleInfo.ModuleKind Kind;
    internal List<string> CodeParts = new List<string>();

    /// <summary>Gives the analyzer the code read, with the names it must keep and the project's other code.</summary>
    internal void Foldata()
    {
        Code = SourceCodeSel;
        ComponentType = CmpType;
        ComponentName = SourceModName;
        ReservedNames = new Dictionary<string, string>(SourceCodeDict);
        Kind = CodeMode == ModuleKind.FormModule ? ProjectState.ModuleInfo.ModuleKind.UserForm : ProjectState.ModuleInfo.ModuleKind.Module;
        CodeParts = Regex.Split(SourceCodeSel, @"(?=^\s*(?:(?:Public|Private|Friend)\s+)?(?:Static\s+)?(?:Sub|Function|Property)\s)", RegexOptions.Multiline | RegexOptions.IgnoreCase)
            .Where(p => p.Trim().Length > 0).ToList();
        var project = SourceCode?.VBE.ActiveVBProject;
        ProjectCode = project == null ? string.Empty : string.Join("\r\n", project.VBComponents.Cast<VBComponent>()
            .Where(c => c.Name != SourceModName && c.CodeModule.CountOfLines > 0)
            .Select(c => c.CodeModule[1, c.CodeModule.CountOfLines]));
    }

    /// <summary>Replaces the lines that were read with the text.</summary>
    internal void Foldata(string text)
    {
        if (SourceCode == null || NumberOfLines == 0) return;
        SourceCode.DeleteLines(StartLine1Based, NumberOfLines);
        SourceCode.InsertLines(StartLine1Based, text);
        NumberOfLines = text.Replace("\r\n", "\n").Split('\n').Length;
    }
}

internal static partial class ProjectState
{
    internal sealed partial class ModuleInfo
    {
        internal enum ModuleKind
        {
            Module,
            UserForm
        }
    }
}

/// <summary>The compressor's options, shared by the form and the analyzer.</summary>
internal static class CompressorSettings
{
    internal static bool RemoveEmptyLines;
    internal static string CurPattern;
    internal static bool displayC;
    internal static bool checkBoxComment;
    internal static bool IncludeStrings;

    /// <summary>The new names still free, taken from the front.</summary>
    internal static List<string> NamePool = new List<string>();

    /// <summary>Fills the name pool from the chosen pattern: a built-in code set or a naming-workbook column.</summary>
    internal static void Initialize()
    {
        if (CurPattern == StandardPatterns.LabelFormat(SynthesisEnum.Unknown)) NamePool = CodeListBuilder.BuildTripleCodes();
        else if (CurPattern == StandardPatterns.LabelFormat(SynthesisEnum.Styl1)) NamePool = CodeListBuilder.BuildNineCharCodes();
        else if (CurPattern == StandardPatterns.LabelFormat(SynthesisEnum.Styl2)) NamePool = CodeListBuilder.BuildFiveCharCodes();
        else
        {
            if (!CodeListBuilder.IsLoaded) CodeListBuilder.LoadWorkbookColumns();
            NamePool = CodeListBuilder.SheetColumns.TryGetValue(CurPattern ?? string.Empty, out var names) ? new List<string>(names) : new List<string>();
        }
    }

    /// <summary>Every match of the pattern in the text, joined by the separator.</summary>
    internal static string JoinMatches(string text, string pattern, string separator, bool ignoreCase)
    {
        return string.Join(separator, Regex.Matches(text, pattern, ignoreCase ? RegexOptions.IgnoreCase | RegexOptions.Multiline : RegexOptions.Multiline)
            .Cast<Match>().Select(m => m.Value));
    }
}

internal enum SynthesisEnum
{
    Unknown,
    Styl1,
    Styl2
}

internal static class StandardPatterns
{
    /// <summary>The pattern name of a built-in naming style.</summary>
    internal static string LabelFormat(SynthesisEnum style) => "$" + style;
}

internal static class RegexPatterns
{
    /// <summary>A name VBA does not allow: one that starts with a digit or holds other than letters, digits and _.</summary>
    internal const string RegexIllegalVar = @"\b\d\w*";
}

/// <summary>The compressor form's messages.</summary>
internal static class StringsConst
{
    internal const string msgImportProbably = "正在分析代码……";
    internal const string msgvbproj = "请先打开一个 VBA 工程的代码窗口。";
    internal const string msgTitlePrompt = "提示";
    internal const string msgOpendesign = "无法读取该模块的代码。";
    internal const string captionSeparator = ",";
    internal const string msgWriteBackDone = "已写回模块。";
    internal const string backupSuffix = "_备份";
    internal const string backupDateFormat = "yyyyMMdd_HHmmss";
    internal const string backupSeparator = "";
    internal const string msgConfirmAll = "将处理并写回工程中的全部模块，是否继续？";
    internal const string msgConfirmAllTitle = "全部处理";
    internal const string msgAllDone = "全部模块已处理。";
    internal const string msgCopyTip = "结果已复制到剪贴板。";
    internal const string msgEditDB = "请在打开的文件夹中编辑命名数据库。";
    internal const string msgRegEditDir = "/select,";
    internal const string msgCompressVariablesWarning = "压缩变量名后，请检查被其它模块引用的公共变量。";
    internal const string msgCompressProcWarning = "压缩过程名后，请检查被其它模块或按钮调用的过程。";
    /// <summary>What the DataBase button opens: the folder of the naming database.</summary>
    internal static readonly string msgDatabaseLink = AppConstants.DefaultDbDirectory;
}

/// <summary>Renames the names of one code part by the analyzer's map.</summary>
internal sealed class VbaCodeTransformer
{
    internal VbaCodeTransformer(string code, SourceAnalyzer analyzer)
    {
        string text = code;
        if (analyzer.ResultMap != null)
        {
            foreach (var pair in analyzer.ResultMap.OrderByDescending(p => p.Key.Length))
                text = Regex.Replace(text, @"\b" + Regex.Escape(pair.Key) + @"\b", pair.Value);
        }
        ProcessedText = text;
    }

    internal string ProcessedText { get; }
}

internal static partial class CodeListBuilder
{
    private sealed partial class WorksheetFilterHolder
    {
        /// <summary>True for the naming-pattern sheet.</summary>
        internal bool IsNamingSheet(ExcelWorksheet sheet) => sheet.Name == StringTable.bir(523283324);
    }
}
