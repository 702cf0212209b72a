namespace VBACodeAssistantPro.Properties
{
    /// <summary>The code library menu's texts.</summary>
    internal static class Resources
    {
        /// <summary>The parent path of top-level nodes, and the tag of the library's own bar items.</summary>
        internal static string RootNode => "\\";

        /// <summary>The placeholder item of a submenu not yet built.</summary>
        internal static string RightClickmenus1 => "...";

        /// <summary>The text of a separator item.</summary>
        internal static string RightClickmenus2 => "-";

        internal static string RightClickmenus3 => "命令";

        internal static string RightClickmenus4 => "Commands";

        internal static string AutoCommand => "代码管理器";

        /// <summary>A Sub, Function or Property declaration.</summary>
        internal static string FunctionOrSub_Match => @"^\s*((Public|Private|Friend)\s+)?(Static\s+)?(Sub|Function|Property\s+(Get|Let|Set))\s+\w+";

        internal static string WorkAfterParsing => "Excel 工作簿 (*.xlsx)|*.xlsx";

        internal static string ExpressionOnclude => "yyyy-MM-dd";

        /// <summary>The export sheet; the import reads sheets whose names start with "代码库_".</summary>
        internal static string Offices => "代码库_导出";

        internal static string Offices_Binding => "nodetype,parentnodepath,nodename,codeownership,codetype,codecontent,industrycategory,codeapplications,permissiongroup,description,tagstring,demopathorurl,supportx64,valid";

        /// <summary>The header of the columns that continue a long code.</summary>
        internal static string offence => "codecontent";

        internal static string offsetSet => "BranchNode";

        internal static string RecordDest => "RootNode";

        internal static string noThing => "LeafNode";

        internal static string ResolutionProjectName => "text";

        internal static string CheckVersion2 => "statement";

        internal static string TheStatement => "FunctionOrSub";

        internal static string RestrictedRange => "StandardModule";

        internal static string AllowRef => "ClassModule";

        internal static string Authorize => "FormModule";

        internal static string CheckVersion => "None";

        internal static string TheInvention => "All";

        internal static string samebody => "FrHGLyTmee";

        internal static string Listcode => "是";

        internal static string EncodingSequence => "导出完成。";

        internal static string InterestingBonuses => "代码库命令";

        internal static string IntensiveFrequency => "CodeLibraryCommands";

        internal static string file_association => "CodeManager";

        internal static string browse => "Command_";

        internal static string Ambien => "CodeLibraryCommand";

        internal static string AddCodeTofoder_ProgramWasUsed => "试用次数已用完，请注册后继续使用。";

        internal static string AddCodeTofoder_ToolTip1 => "提示";

        internal static string AddCodeTofoder_OperationalCode => "请先打开一个代码窗口。";

        internal static string AddCodeTofoder_YourCopy => "您的版本：";

        internal static string AddCodeTofoder_Limited => "未注册版本不能插入模块。";

        internal static string AddCodeTofoder_TheProcedure => "已有同名模块，是否替换？";

        internal static string AddCodeTofoder_NoInformationReturned => "没有可插入的代码。";

        internal static string AddCodeTofoder_ThisOperationCannotBeCompleted => "无法完成此操作：";

        internal static string AddCodeTofoder_ThisOperationCannotBeCompleted2 => "无法完成此操作。";

        internal static string AddCodeTofoder_InsertFailed => "插入失败。";

        internal static string AddCodeTofoder_TheFormModule => "已有同名窗体模块，是否替换？";
    }
}
