/*
 * Reads the code library and the hint list from Excel workbooks through EPPlus. LoadModelsFromFile
 * opens a workbook and first rewrites an old-format first sheet into a new 代码库_旧版 sheet in memory.
 * It then reads every sheet whose name starts with 代码库_, maps columns by header text, turns each
 * row into an ExcelModel and reports skipped and rejected rows in one message. RefineCodeType
 * corrects a code type against the declaration pattern. 后台载入智能提示 loads the 提示 sheet of the hint
 * workbook on a worker task into the shared static InputList and the two lists filtered from it.
 */
using OfficeOpenXml;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using static VBACodeAssistantPro.DBEnum;

namespace VBACodeAssistantPro
{
    /// <summary>
    /// A single instance is built by the static constructor and handed out by GetInstance; its
    /// instance methods keep no state of their own, while the hint lists and the load flag are
    /// static and shared.
    /// </summary>
    public class ExcelHelper
    {
        private static readonly ExcelHelper _instance = null;
        
        /// <summary>
        /// The lower-case header names of a code-library sheet; LoadModelsFromFile looks up the
        /// same names, and header text is matched case-sensitively.
        /// </summary>
        private static string[] ColumnNames = new string[]{"nodetype","parentnodepath","nodename","codeownership","codetype","codecontent",
                                                             "industrycategory", "codeapplications","permissiongroup","description","tagstring",
                                                             "demopathorurl","supportx64","valid"};
        /// <summary>
        /// Cleared and refilled in place on every load, so a held reference sees the new items; the
        /// two lists below are replaced with new List objects instead, so references to them must
        /// be read again after a load.
        /// </summary>
        public static List<InputItem> InputList = new List<InputItem>();     //提示词列表
        /// <summary>
        /// Items of InputList whose category is empty.
        /// </summary>
        public static List<InputItem> InputList排除前缀 = new List<InputItem>();
        /// <summary>
        /// Items of the list above whose content contains a CRLF, i.e. spans more than one line.
        /// </summary>
        public static List<InputItem> InputList排除前缀加多行 = new List<InputItem>();
        /// <summary>
        /// Read by 后台载入智能提示 to skip loading again; written by 载入智能提示列表.
        /// </summary>
        private static bool IsInputTipLoaded = false;

        /// <summary>A Sub, Function or Property declaration, as the library menu recognises one.</summary>
        private static readonly string LUBAN_SPECIFY_CODE = Properties.Resources.FunctionOrSub_Match;

        /// <summary>The hint workbook in the database folder: sheet "提示", names in B and code in C.</summary>
        internal const string DefaultTableFile = "VBA代码提示.xlsx";

        /// <summary>The marks around the caret place in a hint's code; they are no part of the code.</summary>
        private const string sFunctionMin = "<$";
        private const string sFunctionEnd = "$>";

        static ExcelHelper()
        {
            _instance = new ExcelHelper();
        }

        internal static ExcelHelper GetInstance()
        {
            return _instance;
        }
        /// <summary>
        /// 旧版升级到 代码助手数据_v1.4.x 
        /// </summary>
        /// <param name="workbook"></param>
        /// <param name="excelPackage"></param>
        internal void ConvertLegacySheet(ref ExcelWorkbook workbook, ExcelPackage excelPackage)
        {
            ConvertLegacySheet(ref workbook);
        }

        /// <summary>
        /// 旧版升级到 代码助手数据_v1.3.x 
        /// </summary>
        /// <param name="workbook"></param>
        internal void ConvertLegacySheet(ref ExcelWorkbook workbook)
        {
            // 判断是否是旧版工作表
            if (workbook.Worksheets[1].Cells[1, 1].Value?.ToString() == "路径")
            {
                // The new sheet's name starts with 代码库_, so the loader's sheet loop, which runs
                // after this conversion, reads it like any other library sheet; nothing here saves
                // the package, so the conversion exists only for this load.
                var excelWorksheet = workbook.Worksheets.Add("代码库_旧版"); //创建一个新的sheet在代码库_旧版
                var path = String.Empty;
                var tmpsTring = String.Empty;
                var fileType = string.Empty;
                // Last used row of the old sheet; row 1 is its header and data starts at row 2.
                var dimEndRow = workbook.Worksheets[1].Dimension.End.Row;      // 数据行数

                // Fifteen headers, lower-cased to match the case-sensitive keys the loader looks
                // up; the data rows below fill only the first 14 columns, leaving savedate empty.
                var titleRow = "NodeType,ParentNodePath,NodeName,CodeOwnership,CodeType,CodeContent,IndustryCategory,CodeApplications,PermissionGroup,Description,TagString,DemoPathOrUrl,SupportX64,valid,SaveDate".ToLower().Split(',');
                for (int i = 0; i <= titleRow.GetUpperBound(0); i++)
                {
                    excelWorksheet.Cells[1, i + 1].Value = titleRow[i];
                }

                // Rows 2 and 3 get the same branch-node row with parent path \, which the loader
                // turns into a RootNode; row 3 is then renamed to the 子菜单 node.
                var data1 = new string[] { "BranchNode", "\\", "非业界通用_旧版", "Private", "FunctionOrSub", string.Empty, "此功能由版主设置", "All", "\\主菜单,\\代码菜单,\\转换", string.Empty, string.Empty, string.Empty, string.Empty, "是" };
                for (int i = 0; i <= data1.GetUpperBound(0); i++)
                {
                    excelWorksheet.Cells[2, i + 1].Value = data1[i];
                    excelWorksheet.Cells[3, i + 1].Value = data1[i];
                }
                excelWorksheet.Cells[3, 3].Value = "非业界通用_旧版-子菜单";
                // Old row r is written to new row r + 2, below the two branch rows; e.g. old row 2
                // lands in row 4.
                for (int rowIndex = 2; rowIndex <= dimEndRow; rowIndex++)
                {
                    // Column A holds the node path; a null cell here throws, and the exception
                    // leaves this method into LoadModelsFromFile's outer catch, ending the whole
                    // load.
                    path = workbook.Worksheets[1].Cells[rowIndex, 1].Value.ToString();
                    path = path.Replace("udt_代码库", "非业界通用_旧版");
                    if (workbook.Worksheets[1].Cells[rowIndex, 2].Value == null)
                    {
                        tmpsTring = string.Empty;
                    }
                    else
                    {
                        tmpsTring = workbook.Worksheets[1].Cells[rowIndex, 2].Value.ToString();
                    }
                    var ss1 = path.Split('\\');
                    // Only rows whose column B text is exactly the sub/function label can be roots
                    // or leaves; any other text makes a branch. Among those, a path with one
                    // backslash, e.g. 非业界通用_旧版\A splitting into two parts, is a RootNode and a
                    // deeper path a LeafNode.
                    if (tmpsTring != "子程序,sub,子函数,function")      // 根据类型判断节点是LeafNode还是BranchNode
                    {
                        fileType = "BranchNode";
                    }
                    else
                    {
                        if (ss1.GetUpperBound(0) == 1)
                        {
                            fileType = "RootNode";
                        }
                        else
                        {
                            fileType = "LeafNode";
                        }
                    }

                    // Splits at the last backslash: "非业界通用_旧版\A\B" gives parent "非业界通用_旧版\A" and
                    // name "B"; a path with no backslash is a root, under "\".
                    int wz = path.LastIndexOf('\\');

                    var newName = path.Substring(wz + 1);
                    var newParentPath = wz < 0 ? "\\" : path.Substring(0, wz);

                    // Column B's text becomes both the code type (through 旧版代码类型) and the code
                    // content column of the new row.
                    var CodeTypestr = 旧版代码类型(tmpsTring);
                    var data3 = new string[] { fileType, newParentPath, newName, "Private", CodeTypestr, tmpsTring, "此功能由版主设置", "All", "\\主菜单,\\代码菜单,\\转换", string.Empty, string.Empty, string.Empty, string.Empty, "是" };
                    for (int i = 0; i < 14; i++)
                    {
                        excelWorksheet.Cells[rowIndex + 2, i + 1].Value = data3[i];
                    }
                }            // for 数据行数end
            }
        }

        /// <summary>
        /// Returns the rows of every 代码库_ sheet as ExcelModel objects, or null only when the path
        /// can't make a FileInfo. validRowCount counts added rows, invalidRowCount duplicate leaves
        /// and rows that threw, TotalRowCount rows with both a parent path and a name. ErrorMsg
        /// gathers a failure message, skipped sheets and rejected row numbers; after an exception
        /// outside the row loop the rows read so far are still returned. With IsOnlyPublic, leaf
        /// rows not marked Public are dropped uncounted.
        /// </summary>
        internal List<ExcelModel> LoadModelsFromFile(string excelFileFullName, out int validRowCount,out int invalidRowCount, out int TotalRowCount, out string ErrorMsg,bool IsOnlyPublic)
        {
            ExcelPackage excelPackage = null;
            System.IO.FileInfo fileInfo;
            List<ExcelModel> model;

            ExcelModel entity; //实体
            ExcelWorkbook workbook;
            int i;
            // Header text to column number, rebuilt for each sheet.
            Dictionary<String, int> d = new Dictionary<string, int>();      //定义词典
            // Parent path plus node name of each leaf already taken, kept across all sheets, so a
            // repeat in a later sheet is rejected as well; the value is the first row number.
            Dictionary<String, int> dictParentPathNodeName = new Dictionary<string, int>();      //定义词典 ParentPath+NodeName
            string sheetErrorMsg;
            bool isHaveData;
            string iRowNumbers;


            model = new List<ExcelModel>(); // 实例化 模型类列表
            validRowCount = 0;
            invalidRowCount = 0;
            TotalRowCount = 0;                      // 计数 Excel表 符合{代码库_}的数据估计记录数
            ErrorMsg = string.Empty;
            iRowNumbers = string.Empty;             // 无父路径、重复或出错数据行的Excel行号
            sheetErrorMsg = string.Empty;           // 跳过的Sheet说明
            // Set true at each sheet start and cleared at the sheet's first rejected row, so the "
            // of <sheet>: " label is written once per sheet.
            isHaveData = false;
            d.Clear();
            try
            {
                // A path the FileInfo constructor rejects makes the method return null; every
                // later failure still returns the list.
                fileInfo = new System.IO.FileInfo(excelFileFullName);
            }
            catch
            {
                ErrorMsg = "文件路径不正确";
                return null;
            }
            try
            {
                excelPackage = new ExcelPackage(fileInfo);
                try
                {
                    workbook = excelPackage.Workbook;
                    // 读取数据之前可能需要升级数据
                    ConvertLegacySheet(ref workbook, excelPackage);  // 升级旧版，暂时保留，为了兼容老表格

                    // Runs after the conversion, so a sheet added by it is iterated too; sheets
                    // not named 代码库_ are passed over without a message.
                    foreach (var worksheet in workbook.Worksheets)      // 遍历Sheet集
                    {
                        isHaveData = true;                              // 每个sheet 
                        d.Clear();
                        if (worksheet.Name.StartsWith("代码库_"))      // 专注读取该开头的sheet，非该开头的不读取
                        {
                            // Dimension is null on an empty sheet, which counts as 0 rows and
                            // columns, so the sheet is skipped with a message below.
                            int sheetDimEndRow = worksheet.Dimension?.End.Row ?? 0;       // 1  2(开始理论上节点数据)
                            var sheetDimEndColumn = worksheet.Dimension?.End.Column ?? 0; //数据列数
                            if (sheetDimEndRow < 2)
                            {
                                sheetErrorMsg = sheetErrorMsg + worksheet.Name + "，第2行之后没有代码数据----该Sheet1已跳过" + Environment.NewLine;
                                continue;
                            }

                            // Fewer than 14 used columns can't hold all required headers; columns
                            // from 15 on carry code text that continues codecontent.
                            if (sheetDimEndColumn < 14)
                            {
                                sheetErrorMsg = sheetErrorMsg + worksheet.Name + "，列数不足14列---该Sheet已跳过" + Environment.NewLine;
                                continue;
                            }

                            // Row 1 fills the header map d; every later row becomes one model or
                            // is skipped, and anything thrown inside a row is caught for that row
                            // alone.
                            for (i = 1; i <= sheetDimEndRow; i++)
                            {
                                if (i == 1)   //先遍历一次，把第一行，列名读取，变成词典
                                {
                                    for (int j = 1; j <= sheetDimEndColumn; j++)
                                    {
                                        // Header text is used as-is, so keys are case-sensitive. A
                                        // required name missing here makes the row lookups below
                                        // throw, and each row is then counted invalid. An empty
                                        // header cell is skipped.
                                        if (worksheet.Cells[i, j].Value != null) d[worksheet.Cells[i, j].Value.ToString()] = j;
                                    }
                                }
                                else        //开始读取每行数据
                                {
                                    try
                                    {
                                        entity = new ExcelModel();
                                        entity.RowNumber = i;   // 记录行号 
                                        // An empty nodetype cell means a leaf; other text goes
                                        // through EnumHelper.GetEnumName, so it must equal a
                                        // NodeType description or name, or the row throws and is
                                        // counted invalid.
                                        var obj = worksheet.Cells[i, d["nodetype"]].Value;     // 按列名
                                        if (obj == null)
                                        {
                                            entity.NodeType = NodeType.Leaf;
                                            obj = string.Empty;
                                        }
                                        else
                                        {
                                            entity.NodeType = EnumHelper.GetEnumName<NodeType>(obj.ToString());
                                        }
                                        obj = worksheet.Cells[i, d["parentnodepath"]].Value;
                                        // A row with no parent path is listed in the row-number
                                        // message but is not counted in any of the three counters.
                                        if (obj == null)
                                        {
                                            iRowNumbers = iRowNumbers + i.ToString() + ",";
                                            continue;                                       // 节点父路径(ParentNodePath)为空的不存储
                                        }
                                        entity.ParentNodePath = obj.ToString();
                                        // Runs before the trailing backslash is removed, because a
                                        // root's parent path \ becomes empty below. A RootNode
                                        // whose parent isn't \ becomes a BranchNode, any non-leaf
                                        // under \ becomes a RootNode, and leaves keep their type.
                                        if (entity.NodeType == NodeType.RootNode && entity.ParentNodePath != "\\")
                                        {
                                            //子节点：根节点也不可变
                                            entity.NodeType = NodeType.BranchNode;
                                        }
                                        else if (entity.ParentNodePath == "\\" && entity.NodeType != NodeType.Leaf)
                                        {
                                            //根节点：父节点是根节点且只能是根节点
                                            entity.NodeType = NodeType.RootNode;
                                        }
                                        // Drops one trailing backslash, e.g. \主菜单\ becomes \主菜单
                                        // and \ becomes an empty string.
                                        if (entity.ParentNodePath.EndsWith("\\"))
                                        {
                                            entity.ParentNodePath = entity.ParentNodePath.Substring(0, entity.ParentNodePath.Length - 1);  //去掉最后一个"\"
                                        }
                                        obj = worksheet.Cells[i, d["nodename"]].Value;         // 当前节点名称
                                        // A blank name skips the row silently, with no row number
                                        // or count.
                                        if (obj == null || String.IsNullOrWhiteSpace(obj.ToString()))
                                        {
                                            continue;
                                        }
                                        entity.NodeName = obj.ToString();
                                        // Counted here, before the public filter, the duplicate
                                        // check and the valid column, so TotalRowCount can exceed
                                        // the sum of the other two counters.
                                        TotalRowCount++;

                                        // Non-leaf rows keep Private, skip every column below and
                                        // are added whatever their valid cell holds; IsOnlyPublic
                                        // doesn't drop them.
                                        entity.CodeOwnership = CodeOwnership.Private;
                                        if (entity.NodeType == NodeType.Leaf)                // 只有叶子节点才要判断有无重复以及是否可读可用
                                        {
                                            obj = worksheet.Cells[i, d["codeownership"]].Value;   // 按列名
                                            if (obj != null) { entity.CodeOwnership = EnumHelper.GetEnumName<CodeOwnership>(obj.ToString()); }

                                            if (IsOnlyPublic && entity.CodeOwnership != CodeOwnership.Public)
                                            {
                                                entity = null;
                                                continue;
                                            }

                                            // The key is parent path and name joined with no
                                            // separator, e.g. parent \主菜单 and name X give \主菜单X;
                                            // only the first row with a key is read, and later
                                            // ones are counted invalid.
                                            String rkey = entity.ParentNodePath + entity.NodeName;
                                            if (!dictParentPathNodeName.ContainsKey(rkey))        // 如果词库没有该代码，则保存该代码
                                            {
                                                dictParentPathNodeName.Add(rkey, i);
                                                //code code type
                                                obj = worksheet.Cells[i, d["codetype"]].Value;
                                                if (obj == null)
                                                {
                                                    entity.CodeType = CodeType.statement;
                                                }
                                                else
                                                {
                                                    entity.CodeType = EnumHelper.GetEnumName<CodeType>(obj.ToString());
                                                }
                                                /*代码内容*/
                                                obj = worksheet.Cells[i, d["codecontent"]].Value;   // codecontent 20220627
                                                // Columns from 15 on hold the rest of long code;
                                                // each non-empty one is appended, in column order,
                                                // to the codecontent text.
                                                for (int j = 15; j <= sheetDimEndColumn; j++)
                                                {
                                                    if (worksheet.Cells[i, j].Value != null)
                                                    {
                                                        obj = obj.ToString() + worksheet.Cells[i, j].Value.ToString();   // codecontent 20220627    可能代码内容超长，分割到P列, 用P/Q/R... 列  214748364
                                                    }
                                                }

                                                if (obj != null)
                                                {
                                                    // All line breaks become CRLF (bare LF is turned
                                                    // into CRLF, existing CRLF kept), then runs of two
                                                    // or more CRLF collapse to one, dropping blank
                                                    // lines: "a\n\n\r\nb" ends as "a\r\nb".
                                                    entity.CodeContent = obj.ToString().Replace("\r\n", "\n");
                                                    entity.CodeContent = entity.CodeContent.ToString().Replace("\n", "\r\n");
                                                    entity.CodeContent = Regex.Replace(entity.CodeContent, "(\r\n){2,}", "\r\n");
                                                    // The sheet's code type is checked against the
                                                    // content, so a mislabelled FunctionOrSub or
                                                    // statement is corrected.
                                                    entity.CodeType = RefineCodeType(entity.CodeType, entity.CodeContent);    //20221018 因不同类型需要不同缩进方式，增加了除statement以外的类型 所以增加某人[function,sub,dim语句类型 利于缩进查询，程序语句除外 因为很可能像广泛包含]
                                                }
                                                else
                                                {
                                                    // A leaf without code gets this placeholder text
                                                    // instead of null.
                                                    entity.CodeContent = "此节点叶子节点无代码";
                                                }
                                                // When the first character's code is above 127 and
                                                // the content is longer than one character, the
                                                // marker text is prefixed; its leading apostrophe
                                                // starts a VBA comment.
                                                if (entity.CodeContent != null && entity.CodeContent.Length > 1 && entity.CodeContent.Substring(0, 1)[0] > 127)
                                                {
                                                    entity.CodeContent = "'【非中文】" + entity.CodeContent;
                                                }
                                                /*行业分类*/
                                                obj = worksheet.Cells[i, d["industrycategory"]].Value;
                                                if (obj == null)
                                                {
                                                    entity.IndustryCategory = IndustryCategory.None;
                                                }
                                                else
                                                {
                                                    entity.IndustryCategory = EnumHelper.GetEnumName<IndustryCategory>(obj.ToString());
                                                }
                                                /*申请环境*/
                                                entity.CodeApplications = CodeApplication.All;
                                                obj = worksheet.Cells[i, d["codeapplications"]].Value;   //"all;sheet,userform,class,classmodule,module,workbook"
                                                if (obj != null)
                                                {
                                                    // Enum.Parse here is case-sensitive and throws on
                                                    // text that names no member, which makes the row
                                                    // invalid.
                                                    entity.CodeApplications = (CodeApplication)Enum.Parse(typeof(CodeApplication), obj.ToString());
                                                }
                                                /*权限分类*/
                                                obj = worksheet.Cells[i, d["permissiongroup"]].Value;
                                                if (obj == null)
                                                {
                                                    // An empty permission cell gets
                                                    // ShortcutHandler.Edition.FrHGLyTmee; a filled one
                                                    // is passed to ShortcutHandler.InvokeLicenseCheck
                                                    // for its value.
                                                    entity.PermissionGroup = ShortcutHandler.Edition.FrHGLyTmee;
                                                }
                                                else
                                                { 
                                                    entity.PermissionGroup = ShortcutHandler.InvokeLicenseCheck(obj.ToString());
                                                }
                                                /*详细描述*/
                                                obj = worksheet.Cells[i, d["description"]].Value;       // description
                                                if (obj != null)
                                                {
                                                    entity.Description = obj.ToString();
                                                }
                                                else
                                                {
                                                    entity.Description = String.Empty;
                                                }
                                                /*标签*/
                                                obj = worksheet.Cells[i, d["tagstring"]].Value;      // tagstring
                                                if (obj != null)
                                                {
                                                    entity.Tagstring = obj.ToString();
                                                }
                                                else
                                                {
                                                    entity.Tagstring = String.Empty;
                                                }
                                                /*DemoURL*/
                                                obj = worksheet.Cells[i, d["demopathorurl"]].Value;    //"demopathorurl",
                                                if (obj == null)
                                                {
                                                    entity.DemoPathOrUrl = String.Empty;
                                                }
                                                else
                                                {
                                                    entity.DemoPathOrUrl = obj.ToString();
                                                }
                                                /*x64*/
                                                obj = worksheet.Cells[i, d["supportx64"]].Value;    //"supportx64",
                                                if (obj == null)
                                                {
                                                    entity.SupportX64 = false;
                                                }
                                                else
                                                {
                                                    // Any text containing 是 counts as yes; anything
                                                    // else, e.g. 否 or Y, is false.
                                                    entity.SupportX64 = obj.ToString().ToUpper().Contains("是") ? true : false;
                                                }
                                                // The load time, not a value from the sheet.
                                                entity.SaveDate = DateTime.Now;
                                                /*可用性*/
                                                obj = worksheet.Cells[i, d["valid"]].Value;      //"valid  "
                                                if (obj == null)
                                                {
                                                    // An empty valid cell means valid; a leaf marked
                                                    // otherwise is neither added nor counted.
                                                    entity.valid = true;
                                                }
                                                else
                                                {
                                                    entity.valid = obj.ToString().ToUpper().Contains("是") ? true : false;
                                                }
                                                if (entity.valid == true)
                                                {
                                                    model.Add(entity);
                                                    validRowCount++;        // 统计有效数
                                                }
                                            }
                                            else                                            // 如果词库已有该代码，则不保存
                                            {
                                                invalidRowCount++;                          // 统计无效数
                                                // The first rejection in this sheet writes the sheet
                                                // label before the row numbers, e.g. " of <代码库_A>: 5
                                                // , 9 , ".
                                                if (isHaveData)
                                                {                                           // 只第一个设置该参数为true
                                                    iRowNumbers = iRowNumbers + " of <" + worksheet.Name + ">: ";
                                                    isHaveData = false;
                                                }
                                                iRowNumbers = iRowNumbers + i.ToString() + " , ";
                                            }
                                        } else           // 不是叶结点 则 直接加model
                                        {
                                            model.Add(entity);
                                            validRowCount++;        // 统计有效数
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        invalidRowCount++;      // 统计无效数
                                        if (isHaveData)
                                        {
                                            iRowNumbers = iRowNumbers + " of <" + worksheet.Name + ">: ";
                                            isHaveData = false;
                                        }
                                        // The row number is followed directly by the exception
                                        // message and a full-width semicolon.
                                        iRowNumbers = iRowNumbers + i.ToString() + ex.Message + "；";
                                    }
                                }
                            } // for 行读取完毕
                            // The last full-width semicolon is trimmed and a line break ends the
                            // text; iRowNumbers carries on across sheets, so each sheet's
                            // rejections follow the previous ones.
                            if (iRowNumbers.EndsWith("；"))
                            {
                                iRowNumbers = iRowNumbers.Substring(0, iRowNumbers.Length - 1);
                            }
                            if (iRowNumbers.Length > 0)
                            {
                                iRowNumbers = iRowNumbers + Environment.NewLine;
                            }
                        }     // if sheet名称为“代码库_”开头end
                    }         // forSheet读取完毕
                }
                finally
                {
                    // The package is disposed even when reading throws; the outer catch then turns
                    // the exception into ErrorMsg while model keeps the rows already added.
                    excelPackage.Dispose();
                }
                if (ErrorMsg.EndsWith("；"))
                {
                    ErrorMsg = ErrorMsg.Substring(0, ErrorMsg.Length - 1);
                }
            }
            catch (Exception ex)
            {
                ErrorMsg = ex.Message + Environment.NewLine;
            }
            // Final message: any exception text, then the skipped-sheet notes, then the rejected
            // row numbers.
            ErrorMsg = ErrorMsg + sheetErrorMsg + iRowNumbers;
            return model;      // 返回值
        }
        /// <summary>
        /// 因不同类型需要不同缩进方式，增加了除statement以外的类型 所以增加某人[function,sub,dim语句类型 利于缩进查询，程序语句除外 因为很可能像广泛包含]  20221018
        /// </summary>
        /// <param name="nCodeType"></param>
        /// <param name="CodeContentCache"></param>
        /// <returns></returns>
        internal static CodeType RefineCodeType(CodeType nCodeType, string CodeContentCache)
        {
            // The pattern is matched case-insensitively anywhere in the content. FunctionOrSub
            // without a match becomes statement, statement with a match becomes FunctionOrSub, and
            // any other type is returned as given.
            if (nCodeType == CodeType.FunctionOrSub && !Regex.IsMatch(CodeContentCache, LUBAN_SPECIFY_CODE, RegexOptions.IgnoreCase))
            {
                return CodeType.statement;
            }

            if (nCodeType == CodeType.statement && Regex.IsMatch(CodeContentCache, LUBAN_SPECIFY_CODE, RegexOptions.IgnoreCase))
            {
                return CodeType.FunctionOrSub;
            }

            return nCodeType;
        }
        /// <summary>
        /// 旧版升级到 代码助手数据_v1.4.x
        /// 将旧版代码助手代码库类型转换到新版代码类型
        /// </summary>
        /// <param name="CodeContentCache"></param>
        /// <returns></returns>
        public static string 旧版代码类型(string CodeContentCache)
        {
            // The pattern test comes first, so text it doesn't match is a statement even when it
            // equals the sub/function label; matched text other than that label is UnkonwType.
            if (!Regex.IsMatch(CodeContentCache, LUBAN_SPECIFY_CODE, RegexOptions.IgnoreCase))
            {
                return CodeType.statement.ToString();      // 程序语句  
            }
            if (CodeContentCache == "子程序,sub,子函数,function")
            {
                return CodeType.FunctionOrSub.ToString();  // 函数（结果语句） 
            }
            return CodeType.UnkonwType.ToString();         // 未知类型
        }
        /// <summary>
        /// 启动智能提示时，切换到后台线程去读取数据  20220626
        /// </summary>
        public static void 后台载入智能提示()
        {
            // Returns at once when a load has finished; otherwise the load runs on a Task so the
            // caller isn't blocked, and callers can't expect the lists to be filled on return.
            if(IsInputTipLoaded)    // 如果加载成功，返回
            {
                return;
            }
            Task.Factory.StartNew(() =>
            {
                载入智能提示列表();
            });
        }

        public static void 载入智能提示列表()
        {
            IsInputTipLoaded = false;
            ExcelPackage excelPackage = null;
            try
            {
                //载入智能提示
                InputList.Clear();
                // Opens the hint workbook in the database folder; a missing workbook or 提示 sheet
                // ends in the catch, leaving InputList empty.
                excelPackage = new ExcelPackage(new FileInfo(AppConstants.DefaultDbDirectory + DefaultTableFile));
                ExcelWorksheet WorkSheet = excelPackage.Workbook.Worksheets["提示"];
                int lastRow = WorkSheet.Dimension.End.Row;
                for (int i = 2; i <= lastRow; i++)
                {

                    // Column B is the name and column C the content; a null cell in either throws
                    // and ends the load with the items read so far, leaving the two filtered lists
                    // from the previous load. Whitespace-only names are skipped.
                    string str = WorkSheet.Cells[i, 2].Value.ToString().Trim();
                    if (str != string.Empty)
                    {
                        InputItem inputItem = new InputItem();
                        inputItem.SetName(str);
                        // Content gets CRLF line breaks throughout, by the same two-step replace
                        // the library loader uses.
                        inputItem.SetContent(WorkSheet.Cells[i, 3].Value.ToString().Replace("\r\n", "\n"));
                        inputItem.SetContent(inputItem.GetContent().Replace("\n", "\r\n"));
                        inputItem.SetContent(inputItem.GetContent().Replace("\r\n[  ]{1,}|\t", "\r\n"));
                        inputItem.SetContent(CodeContent_Luban(inputItem.GetContent()));          // 格式化，去掉多余空格
                        // The type is judged on content with the <$ and $> caret marks removed, so
                        // they can't affect the match; starting from statement, an item can only
                        // become FunctionOrSub.
                        inputItem.codeType = RefineCodeType(inputItem.codeType, inputItem.GetContent().Replace(sFunctionMin, String.Empty).Replace(sFunctionEnd, String.Empty));   // 再次判断有没有function等字样     
                        InputList.Add(inputItem);
                    }
                }
                InputList排除前缀 = InputList.Where(t => string.IsNullOrEmpty(t.category)).ToList();
                InputList排除前缀加多行 = InputList排除前缀.Where(t => t.GetContent().IndexOf("\r\n") > -1).ToList();


                excelPackage.Dispose();
            }
            catch
            {
                excelPackage?.Dispose();
            }
            // Set after the try, so a failed load also counts as loaded and later calls to
            // 后台载入智能提示 won't start another.
            IsInputTipLoaded=true;
        }

        // 去掉多空格 20220702
        private static string CodeContent_Luban(string sCodeContent)
        {
            string[] xArray = Regex.Split(sCodeContent, "\r\n");
            for (int i = 0; i < xArray.Length; i++)
            {
                if(!Regex.IsMatch(xArray[i], @"^'"))
                {
                    xArray[i] = Regex.Replace(xArray[i], @"[^\S\r\n]+", @" ");   // 1、 行中连续空白符替换为一个空格                                                                   
                    xArray[i] = Regex.Replace(xArray[i], @"^ ", @" ");
                }
            }
            return String.Join("\r\n", xArray);
        }


        /// <summary>
        /// 输入提示项 包括提示名称 一段代码 以及相关属性 20220626
        /// </summary>
        public class InputItem
        {
            internal TreeNodeInfo TreeNode;
            /// <summary>
            /// 去掉首尾空白的提示名称
            /// </summary>
            private string trimmedName;
            /// <summary>
            /// 代码段
            /// </summary>
            private string content;
            private int level;
            /// <summary>
            /// 提示名称
            /// </summary>
            private string name = string.Empty;
            /// <summary>
            /// 代码类型（自动判断）
            /// </summary>
            internal CodeType codeType = CodeType.statement;
            internal string category = string.Empty;
            internal string remark = string.Empty;
            private string searchKey = string.Empty;    // 提示名称的拼音小写，供搜索
            private string firstLine = string.Empty;    // 提示名称的第一行
            private int sortOrder = 9999;
            internal string note = string.Empty;

            public InputItem()
            {
            }
            /// <summary>
            /// 提示名称
            /// </summary>
            /// <returns></returns>
            internal string GetName()
            {
                return this.name;
            }
            /// <summary>
            /// 设置提示名称，同时记录去掉首尾空白的名称
            /// </summary>
            internal void SetName(string sName)
            {
                // Setting the name also stores its trimmed copy, which GetFirstLine and
                // GetSearchKey read; their cached results are not cleared, so renaming after they
                // were read keeps the old values.
                name = sName;
                SetTrimmedName(name.Trim());
            }
            internal string GetTrimmedName()
            {
                return this.trimmedName;
            }
            internal void SetTrimmedName(string sName)
            {
                trimmedName = sName;
            }
            /// <summary>
            /// Content
            /// </summary>
            /// <returns></returns>
            internal string GetContent()
            {
                return this.content;
            }
            /// <summary>
            /// Content
            /// </summary>
            internal void SetContent(string ssContent)
            { 
                content = ssContent;
            }
            /// <summary>
            /// 提示名称的第一行
            /// </summary>
            /// <returns></returns>
            internal string GetFirstLine()
            {
                if (firstLine == string.Empty)
                {
                    // The multiline pattern stops at the first line break because . doesn't match
                    // \n; the result is kept for later calls.
                    firstLine = Regex.Match(GetTrimmedName(), @"^(.)*", RegexOptions.Multiline).Value;
                }
                return firstLine;
            }
            /// <summary>
            /// 提示名称的拼音 转小写
            /// </summary>
            /// <returns></returns>
            internal string GetSearchKey()
            {
                if (searchKey == string.Empty)
                {
                    // PinyinConverter.ToPinyin of the trimmed name, lower-cased and kept for later
                    // calls.
                    searchKey = PinyinConverter.ToPinyin(GetTrimmedName()).ToLower();  // 转小写
                }
                return searchKey;
            }
            internal int GetLevel()
            {
                return this.level;
            }
            internal void SetLevel(int iLevel)
            {
                level = iLevel;
            }
            internal int GetSortOrder()
            {
                return this.sortOrder;
            }
            internal void SetSortOrder(int iSortOrder)
            {
                sortOrder = iSortOrder;
            }
            /// <summary>
            /// 打印提示词条
            /// </summary>
            public override string ToString()
            {
                // Level zero-padded to four digits, then the category and trimmed name, e.g. level
                // 3, an empty category and name Msg give "0003 >>>  Msg".
                return this.GetLevel().ToString("0000") + " >>>  " + category + this.GetTrimmedName();
            }
        }
    }
}
