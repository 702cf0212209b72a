/*
 * Shows a popup menu of a code library tree inside the VBA editor, puts a chosen entry's code into
 * the active module or project, exports the library to an Excel workbook, and adds editor
 * command-bar controls. One instance is created by the static constructor and returned by
 * LoadResources. ShowMenuAtCursor and ShowSearchAtCaret wait until TreeNodeHelper reports that
 * loading is complete. They then call BuildContextMenu, which builds the static ContextMenu once
 * from TreeNodeHelper's tree, and each folder's submenu is filled the first time it opens. Clicks
 * go through OnMenuItemClick or OnCommandBarButtonClick to InsertCodeIntoModule or to
 * vbeHelper.CallByName. ContextMenu, PopupForm, PopupLocation and flatNodes are static state
 * shared by these paths, and licence checks can stop insertion and export before anything is
 * written.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Office.Core;
using Microsoft.Vbe.Interop;
using OfficeOpenXml;
using VBACodeAssistantPro;
using VBACodeAssistantPro.Properties;
using VBACodeAssistantPro.VBE;

/// <summary>
/// 管理相关
/// </summary>
internal sealed partial class CodeLibraryMenu
{
    /// <summary>
    /// The single object, created at the end of the static constructor and returned unchanged by
    /// every LoadResources call.
    /// </summary>
    private static readonly CodeLibraryMenu instance;
    internal TreeView NodeTreeView;
    internal TreeNode SelectedNode;
    internal bool IsBusy;
    /// <summary>
    /// Filled by PushSpareMenuItem with new, empty menu items.
    /// </summary>
    private Stack spareItemStack;
    internal static frmPopMenue PopupForm;
    internal static bool IsOpenedByHotkey;
    internal static Point PopupLocation;
    internal static ContextMenuStrip ContextMenu;
    /// <summary>
    /// Pool of pre-made menu items that AddSubMenuItems pops one at a time. BuildContextMenu clears
    /// it and pushes DicNodePath.Count + 1 items, so each library node can take an item as its
    /// folder is opened.
    /// </summary>
    private Stack menuItemStack;
    /// <summary>
    /// Depth-first list of every library node, rebuilt by RebuildFlatNodeList and read row by row
    /// by ExportNodesToExcel.
    /// </summary>
    private static List<TreeNodeInfo> flatNodes;
    private VBEHelper vbeHelper;
    private CommandBarManager commandBarManager;
    private CommandBar commandBar;
    private VbeAddinManager addinManager;
    private string commandBarName;
    /// <summary>
    /// Maps each control's Parameter string to the CommandBarControl made for it.
    /// AddCommandBarControl adds an entry per control, and CreateCommandBars looks parent bars and
    /// popups up here.
    /// </summary>
    private Hashtable commandControls;
    /// <summary>
    /// Parallel to commandFaceIds: CreateCommandBars pairs entry i of each, so both lists need the
    /// same number of entries, and every face id must parse as an integer.
    /// </summary>
    private string[] commandNames;
    private string[] commandFaceIds;
    /// <summary>
    /// Static, so at most one delay timer exists across calls; StartDelayTimer disposes the old one
    /// before making a new one.
    /// </summary>
    private static System.Windows.Forms.Timer delayTimer;

    /// <summary>
    /// Both stacks are created here, before any menu building pops from them. The command bar name,
    /// command names and face ids come from StringTable.
    /// </summary>
    private CodeLibraryMenu()
    {
        spareItemStack = new Stack();
        menuItemStack = new Stack();
        vbeHelper = VBEHelper.GetInstance(null);
        commandBarManager = CommandBarManager.Initialize(VBEHelper.GetInstance(null).Commandbars);
        commandBarName = StringTable.bir(523265832);
        commandControls = new Hashtable();
        // Comma-separated list: "A,B" gives two commands, and each later becomes one menu item and
        // one command-bar button.
        commandNames = StringTable.bir(523265877).Split(new[] {','});
        commandFaceIds = StringTable.bir(523265536).Split(new[] {','});
    }

    /// <summary>
    /// The other statics, flatNodes included, are set first, and the instance is created last.
    /// </summary>
    static CodeLibraryMenu()
    {
        instance = null;
        PopupForm = null;
        IsOpenedByHotkey = false;
        flatNodes = new List<TreeNodeInfo>();
        instance = new CodeLibraryMenu();
    }

    /// <summary>
    /// 获取唯一实例
    /// </summary>
    /// <returns></returns>
    internal static CodeLibraryMenu LoadResources()
    {
        return instance;
    }

    internal void InitializeResources()
    {
        // Passes the resource stream, a fixed key string and this instance, in a one-element
        // array, to the object returned by AppResources.GetEditor.
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "F)>f5C2%F\\", new object[] {this});
    }

    #region 菜单事件

    /// <summary>
    /// 添加树节点
    /// </summary>
    /// <param name="parentNode"></param>
    /// <param name="nodeInfos"></param>
    /// <returns></returns>
    private void AddTreeNodes(TreeNode parentNode, LinkedList<TreeNodeInfo> nodeInfos)
    {
        TreeNodeInfo nodeInfo;
        foreach (TreeNodeInfo item in nodeInfos)
        {
            nodeInfo = item;
            var treeNode = parentNode.Nodes.Add(nodeInfo.ToString(), nodeInfo.NodeText);
            treeNode.Tag = nodeInfo;
            // The on-screen node's handle is stored on the info object. For folders it is stored
            // again after the styling below.
            nodeInfo.TNodeHandle = treeNode.Handle;
            if (nodeInfo.NodeType == DBEnum.NodeType.Leaf)
                continue;
            treeNode.ImageIndex = 0;
            treeNode.SelectedImageIndex = 1;
            treeNode.ForeColor = Color.LightSeaGreen;
            treeNode.NodeFont = new Font(NodeTreeView.Font, FontStyle.Bold);
            nodeInfo.TNodeHandle = treeNode.Handle;
            this.AddTreeNodes(treeNode, nodeInfo.ChildTreeNodes);
        }
    }

    /// <summary>
    /// 菜单从鼠标位置弹出(注意只允许一次)
    /// </summary>
    /// <param name="location"></param>
    internal void ShowPopupAt(Point location)
    {
        if (PopupForm == null || PopupForm.IsDisposed)
        {
            PopupForm = new frmPopMenue();
            PopupForm.TopMost = false;
        }

        WindowNative.ShowWindow(PopupForm.Handle, 0);
        Rectangle menuBounds;
        // Raises the form by the search box height so the box sits just above the menu. For
        // example, a point (400, 300) with a 24-pixel box puts the form at (400, 276).
        location.Y -= PopupForm.GetSearchBoxHeight();
        PopupForm.Location = location;
        var popupForm = PopupForm;
        menuBounds = ContextMenu.Bounds;
        popupForm.SetWidth(menuBounds.Width);
        PopupForm.Visible = true;
        PopupForm.折叠搜索列表(false);
        PopupForm.TopMost = true;
    }

    /// <summary>
    /// 弹出右键菜单
    /// </summary>
    internal void ShowMenuAtCursor()
    {
        while (!TreeNodeHelper.Instance.IsCompleted)
        {
            Thread.Sleep(100);
        }

        WindowNative.GetCursorPos(out PopupLocation);
        IsOpenedByHotkey = false;
        BuildContextMenu();
        // Pending window messages are handled before KeepOnScreen reads the menu's height and
        // bounds.
        System.Windows.Forms.Application.DoEvents();
        PopupLocation = KeepOnScreen(PopupLocation);
        ShowPopupAt(PopupLocation);
        ContextMenu.Show(PopupLocation);
        ContextMenu.Select();
    }

    /// <summary>
    /// 弹出文本框
    /// </summary>
    internal void ShowSearchAtCaret()
    {
        //显示文本搜索框
        while (!TreeNodeHelper.Instance.IsCompleted)
        {
            Thread.Sleep(100);
        }

        // Places the search at the caret's bottom-left corner rather than at the mouse, and
        // IsOpenedByHotkey records this mode.
        PopupLocation = WindowNative.GetCaretBottomLeft();

        IsOpenedByHotkey = true;
        BuildContextMenu();

        // Adds the search box height, which ShowPopupAt subtracts again, so the form's top lands
        // on the caret point. A caret at Y 500 with a 24-pixel box becomes 524, and then the
        // form's top is at 500.
        PopupLocation.Y += PopupForm.GetSearchBoxHeight();

        ShowPopupAt(PopupLocation);
        PopupForm.Activate();

        PopupForm.折叠搜索列表(false);
        PopupForm.激活搜索框();
    }

    /// <summary>
    /// 检查菜单是否超出屏幕(下、右)
    /// </summary>
    /// <param name="location"></param>
    /// <returns></returns>
    private Point KeepOnScreen(Point location)
    {
        var screen = Screen.FromHandle((IntPtr) VBEHelper
            .GetInstance(null)
            .MainWindow.HWnd);
        var bounds = screen.Bounds;
        var bottom = bounds.Top + bounds.Height;
        bounds = screen.Bounds;
        var right = bounds.Width + bounds.Left;
        if (location.Y + ContextMenu.Height + PopupForm.GetSearchBoxHeight() > bottom)
        {
            bounds = screen.Bounds;
            // Lifts the menu so it ends 50 pixels above the bottom edge. With bottom 1080, menu
            // height 600 and box 24, a Y of 700 (700 + 624 > 1080) becomes 1080 − 624 − 50 = 406.
            location.Y = bottom - ContextMenu.Height - PopupForm.GetSearchBoxHeight() - 50;
        }

        bounds = ContextMenu.Bounds;
        if (location.X + bounds.Width > right)
        {
            var rightEdge = right;
            bounds = ContextMenu.Bounds;
            // Moves left by twice the menu width, leaving one more menu width free on the right.
            // With right 1920 and width 300, an X of 1800 becomes 1320.
            location.X = rightEdge - bounds.Width * 2;
        }

        return location;
    }

    /// <summary>
    /// 显示管理窗体
    /// </summary>
    private void OnManageMenuClick(object sender, EventArgs e)
    {
        VBEHelper.GetInstance(null).ShowFrmManager();
    }

    /// <summary>
    /// 添加新菜单
    /// </summary>
    private ToolStripMenuItem AddMenuItem(string text, ToolStripItemCollection items, EventHandler clickHandler)
    {
        if (text == Resources.RightClickmenus2)
        {
            var separator = new ToolStripSeparator();
            items.Add(separator);
            return null;
        }

        if (string.IsNullOrEmpty(text))
        {
            return null;
        }

        var menuItem = new ToolStripMenuItem(text);
        menuItem.Tag = text + "_Click";
        if (clickHandler != null)
        {
            menuItem.Click += clickHandler;
        }

        menuItem.MouseEnter += OnMenuItemMouseEnter;
        items.Add(menuItem);
        return menuItem;
    }

    /// <summary>
    /// 添加新菜单
    /// </summary>
    private ToolStripMenuItem AddMenuItem(string text, ToolStripItemCollection items,
        ToolStripMenuItem menuItem, EventHandler clickHandler)
    {
        if (text == Resources.RightClickmenus2)
        {
            var separator = new ToolStripSeparator();
            items.Add(separator);
            return null;
        }

        if (string.IsNullOrEmpty(text))
        {
            return null;
        }

        if (menuItem == null)
        {
            menuItem = new ToolStripMenuItem();
        }

        // Pads short captions to at least 20 characters; longer captions are left as they are.
        menuItem.Text = text.PadRight(20);
        menuItem.Tag = text + "_Click";
        if (clickHandler != null)
        {
            menuItem.Click += clickHandler;
        }

        menuItem.MouseEnter += OnMenuItemMouseEnter;
        items.Add(menuItem);
        return menuItem;
    }

    /// <summary>
    /// 菜单项鼠标移入
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void OnMenuItemMouseEnter(object sender, EventArgs e)
    {
    }

    /// <summary>
    /// 右键菜单按钮单击
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void OnMenuItemClick(object sender, EventArgs e)
    {
        PopupForm.Visible = false;
        var menuItem = sender as ToolStripMenuItem;
        if (menuItem.OwnerItem != null)
        {
            if (menuItem.OwnerItem.Tag.ToString() == Resources.RightClickmenus4)
            {
                vbeHelper.CallByName(menuItem.Tag.ToString());
                return;
            }
        }

        try
        {
            // A Tag that is not a TreeNodeInfo gives null here, and any exception from the
            // insertion is swallowed, so a failed click shows nothing.
            var nodeInfo = menuItem.Tag as TreeNodeInfo;
            InsertCodeIntoModule(nodeInfo);
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// 右键菜单打开
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void OnContextMenuOpened(object sender, EventArgs e)
    {
        if (!ContextMenu.Visible)
        {
            PopupForm.开关监测(true);
        }
    }

    /// <summary>
    /// 右键下级菜单打开
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void OnSubMenuOpening(object sender, EventArgs e)
    {
        var menuItem = sender as ToolStripMenuItem;
        var nodeInfo = menuItem.Tag as TreeNodeInfo;

        if (!nodeInfo.中键下级已加载)
        {
            AddSubMenuItems(menuItem, nodeInfo.ChildTreeNodes);
            nodeInfo.中键下级已加载 = true;
        }

        if (menuItem.HasDropDownItems && menuItem.DropDownItems[0].Tag == null)
        {
            menuItem.DropDownItems.RemoveAt(0); //去除展开提示标识
        }
    }

    /// <summary>
    /// 构建右键菜单
    /// </summary>
    internal void BuildMenu()
    {
        var commandsItem = AddMenuItem(Resources.RightClickmenus3, ContextMenu.Items, null);
        // Replaces the "_Click" tag with Resources.RightClickmenus4, the marker that
        // OnMenuItemClick checks on a clicked item's parent.
        commandsItem.Tag = Resources.RightClickmenus4;
        AddMenuItem(Resources.AutoCommand, commandsItem.DropDownItems, OnManageMenuClick).Tag =
            Resources.AutoCommand;
        for (var index = 0; index <= commandNames.GetUpperBound(0); index++)
        {
            // The command name itself becomes the Tag and is passed to CallByName on click.
            var commandItem = AddMenuItem(commandNames[index], commandsItem.DropDownItems, OnMenuItemClick);
            commandItem.Tag = commandNames[index];
        }
    }

    /// <summary>
    /// 添加下级菜单项
    /// </summary>
    /// <param name="parentItem"></param>
    /// <param name="childNodes"></param>
    /// <returns></returns>
    private void AddSubMenuItems(ToolStripMenuItem parentItem, LinkedList<TreeNodeInfo> childNodes)
    {
        TreeNodeInfo nodeInfo;
        ToolStripMenuItem menuItem = null;
        foreach (var child in childNodes)
        {
            nodeInfo = child;
            if (nodeInfo.NodeType == DBEnum.NodeType.Leaf)
            {
                nodeInfo.中键下级已加载 = true;
                menuItem = AddMenuItem(nodeInfo.NodeName, parentItem.DropDownItems,
                    menuItemStack.Pop() as ToolStripMenuItem, OnMenuItemClick);
            }
            else
            {
                menuItem = AddMenuItem(nodeInfo.NodeName, parentItem.DropDownItems,
                    menuItemStack.Pop() as ToolStripMenuItem, null);
                menuItem.DropDownOpening += OnSubMenuOpening;
                // Null Tag marks this placeholder so OnSubMenuOpening can find and remove it.
                AddMenuItem(Resources.RightClickmenus1, menuItem.DropDownItems, null).Tag = null;
            }

            // Replaces the "_Click" tag with the node's info, which the click and opening handlers
            // read back.
            menuItem.Tag = nodeInfo;
        }
    }

    #endregion

    #region 功能实现

    /// <summary>
    /// 判断是不是函数或过程
    /// </summary>
    /// <param name="item"></param>
    /// <returns></returns>
    internal static DBEnum.CodeType ResolveCodeType(TreeNodeInfo item)
    {
        if (item.CodeType == DBEnum.CodeType.FunctionOrSub)
        {
            if (!Regex.IsMatch(item.CodeContentCache,
                    Resources.FunctionOrSub_Match, RegexOptions.IgnoreCase))
            {
                return DBEnum.CodeType.statement;
            }
        }
        else if (item.CodeType == DBEnum.CodeType.statement)
        {
            if (Regex.IsMatch(item.CodeContentCache,
                Resources.FunctionOrSub_Match, RegexOptions.IgnoreCase))
            {
                return DBEnum.CodeType.FunctionOrSub;
            }
        }

        return item.CodeType;
    }

    /// <summary>
    /// 插入代码模块
    /// </summary>
    /// <param name="item"></param>
    internal static void InsertCodeIntoModule(TreeNodeInfo item)
    {
        #region 高级循环控制

        // In trial mode nothing is inserted; only the log is cleared.
        if (LicenseManager.GetInstance().IsTrial())
        {
            CodeAssistantForm.ClearLog();
            return;
        }

        if (LicenseManager.GetInstance().GetLicenseInfo() == DBEnum.StateCode.ProgramCanJoyReg)
        {
            // The use counter grows by one on every call in this licence state. From the 51st call
            // on (counter above 50) a timed message is shown and nothing is inserted.
            LicenseManager.GetInstance().SetInterval(LicenseManager.GetInstance().GetInterval() + 1);

            if (LicenseManager.GetInstance().GetInterval() > 50)
            {
                SystemHelper.ShowTimedMessage(IntPtr.Zero, Resources.AddCodeTofoder_ProgramWasUsed,
                    Resources.AddCodeTofoder_ToolTip1, 0, 0,
                    3500);
                CodeAssistantForm.ClearLog();
                return;
            }
        }

        #endregion

        // Plain text entries are never inserted.
        if (item.CodeType == DBEnum.CodeType.text)
        {
            return;
        }

        var helper = VBEHelper.GetInstance(null);
        var codePane = helper.GetActiveCodePane();
        if (codePane == null)
        {
            if (item.CodeType != DBEnum.CodeType.FormModule)
            {
                SystemHelper.ShowTimedMessage(IntPtr.Zero, Resources.AddCodeTofoder_OperationalCode,
                    Resources.AddCodeTofoder_ToolTip1, 0, 0, 3500);
                //提示请激活需要操作的模块代码窗体后重新执行该命令
                return;
            }
        }

        var codeModule = helper.ActiveCodeModule;
        if (codeModule == null)
        {
            return;
        }

        if (helper.GetActiveVBProject() == null)
        {
            return;
        }

        var vbcomponents = helper.VBComponents;
        if (vbcomponents == null)
        {
            return;
        }

        var text = item.CodeContentCache;
        // The corrected type is written back onto the entry, so later calls and exports see it.
        item.CodeType = ResolveCodeType(item);
        switch (item.CodeType)
        {
            default:
                return;
            case DBEnum.CodeType.statement:
                int selectionStartLine;
                int selectionStartColumn;
                int selectionEndLine;
                int selectionEndColumn;
                // Only the selection's start line is used. InsertLines puts the text at that line
                // and moves the existing lines down, and the layout pass afterwards ignores any
                // error.
                codePane.GetSelection(out selectionStartLine, out selectionStartColumn, out selectionEndLine,
                    out selectionEndColumn);
                codeModule.InsertLines(selectionStartLine, text);
                try
                {
                    helper.函数过程排版();
                }
                catch (Exception)
                {
                }

                break;
            case DBEnum.CodeType.FunctionOrSub:
                codeModule.InsertLines(VBEHelper.SelectionState.GetInsertLine(), text);
                break;
            case DBEnum.CodeType.StandardModule:
            case DBEnum.CodeType.ClassModule:
                #region 标准模块的代码复制

                // In this licence state, copying whole modules stops here. The LatestKnownDate
                // value is read and discarded, the licence is saved, and a limit message is shown.
                if (LicenseManager.GetInstance().GetLicenseInfo() == DBEnum.StateCode.ProgramCanJoyReg)
                {
                    _ = RegistryTimeProbe.LatestKnownDate;
                    LicenseManager.GetInstance().Save();
                    MessageBox.Show(
                        Resources.AddCodeTofoder_YourCopy +
                        LicenseManager.DecodeValue(Resources.AddCodeTofoder_Limited));
                    CodeAssistantForm.ClearLog();
                    return;
                }

                var name = item.NodeName;
                // An empty node name skips the whole module step without any message.
                if (!string.IsNullOrEmpty(name))
                {
                    // canAdd stays true when no component has the same name. It turns false when
                    // the user declines the replacement or the removal fails, and then the failure
                    // message is shown instead.
                    var canAdd = true;
                    // Only the first component with the same name is handled. Answering No leaves
                    // canAdd false and shows the failure message. Answering Yes removes that
                    // component, and the new one is then added under the same name.
                    foreach (VBComponent vBComponent in vbcomponents)
                    {
                        if (vBComponent.Name != name) continue;
                        canAdd = false;
                        if (MessageBox.Show(Resources.AddCodeTofoder_TheProcedure, string.Empty,
                            MessageBoxButtons.YesNo) != DialogResult.Yes) break;
                        try
                        {
                            helper.activevbproject.VBComponents.Remove(vBComponent);
                            canAdd = true;
                            break;
                        }
                        catch (Exception)
                        {
                            canAdd = false;
                            MessageBox.Show(
                                Resources
                                    .AddCodeTofoder_NoInformationReturned);
                            break;
                        }
                    }

                    if (canAdd)
                    {
                        VBComponent component = null;
                        try
                        {
                            // The component is named before its code is added. A clash or an
                            // invalid name throws and is reported with the exception text.
                            if (item.CodeType == DBEnum.CodeType.
                                StandardModule)
                            {
                                component = vbcomponents.Add(
                                    vbext_ComponentType.
                                        vbext_ct_StdModule);
                                component.Name = name;
                                component.CodeModule.AddFromString(text);
                            }
                            else
                            {
                                component = vbcomponents.Add(
                                    vbext_ComponentType.
                                        vbext_ct_ClassModule);
                                component.Name = name;
                                component.CodeModule.AddFromString(text);
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(Resources.
                                AddCodeTofoder_ThisOperationCannotBeCompleted + ex.Message);
                            //请保存EXCEL文件后再执行该命令
                        }
                        finally
                        {
                            if (component != null)
                            {
                                // Releases the COM wrapper for the new component whether or not
                                // setup succeeded.
                                Marshal.FinalReleaseComObject(component);
                            }
                        }
                    }
                    else
                    {
                        SystemHelper.ShowTimedMessage(IntPtr.Zero,
                            Resources.AddCodeTofoder_InsertFailed, Resources.AddCodeTofoder_ToolTip1, 0, 0,
                            3500);
                    }
                }

                break;

                #endregion

            case DBEnum.CodeType.FormModule:

                #region 窗体模块导入VBE

                if (LicenseManager.GetInstance().GetLicenseInfo() == DBEnum.StateCode.ProgramCanJoyReg)
                {
                    _ = RegistryTimeProbe.LatestKnownDate;
                    LicenseManager.GetInstance().Save();
                    MessageBox.Show(
                        LicenseManager.DecodeValue(Resources.AddCodeTofoder_Limited));
                    CodeAssistantForm.ClearLog();
                    return;
                }

                //先检测是否存在同名的窗体模块，如有，删除
                var canImport = true;
                name = item.NodeName;
                foreach (VBComponent vBComponent2 in vbcomponents)
                {
                    if (vBComponent2.Name != name) continue;
                    canImport = false;
                    if (MessageBox.Show(
                            Resources.AddCodeTofoder_TheFormModule,
                            string.Empty,
                            MessageBoxButtons.YesNo) != DialogResult.Yes)
                    {
                        break;
                    }

                    try
                    {
                        helper.activevbproject.VBComponents.Remove(vBComponent2);
                        canImport = true;
                        break;
                    }
                    catch (Exception)
                    {
                        canImport = false;
                        MessageBox.Show(
                            Resources.AddCodeTofoder_NoInformationReturned);
                        break;
                    }
                }

                if (!canImport)
                {
                    SystemHelper.ShowTimedMessage(IntPtr.Zero, Resources.AddCodeTofoder_InsertFailed,
                        Resources.AddCodeTofoder_ToolTip1, 0, 0, 3500);
                    return;
                }

                //先输出缓存文件，然后导入文件
                var frmFile = AppConstants.TempDirectory + item.NodeName + ".frm";
                VBEHelper.窗体模块文件恢复(frmFile, item.CodeContentCache);
                try
                {
                    helper.VBComponents.Import(frmFile);
                }
                catch (Exception)
                {
                    SystemHelper.ShowTimedMessage(IntPtr.Zero,
                        Resources.AddCodeTofoder_ThisOperationCannotBeCompleted2,
                        Resources.AddCodeTofoder_ToolTip1, 0, 0, 3500);
                }

                try
                {
                    File.Delete(frmFile);
                }
                catch (Exception)
                {
                }

                break;

                #endregion
        }
    }

    /// <summary>
    /// Overwrites the line at the selection's start with lineText. When reformat is true and the
    /// ReformatAfterReplace setting is on, the layout routine runs afterwards. The caret then
    /// returns to the original start position.
    /// </summary>
    internal static void ReplaceCurrentLine(string lineText, int lineNumber, bool reformat)
    {
        #region 高级循环控制

        if (LicenseManager.GetInstance().IsTrial())
        {
            CodeAssistantForm.ClearLog();
            return;
        }

        if (LicenseManager.GetInstance().GetLicenseInfo() == DBEnum.StateCode.ProgramCanJoyReg)
        {
            LicenseManager.GetInstance().SetInterval(LicenseManager.GetInstance().GetInterval() + 1);
            // The usage limit depends on the host: above 100 uses when the host executable is
            // EXCEL.EXE, above 50 otherwise. For example, a 60th call is refused in other hosts
            // and allowed in Excel.
            if (
                VBEHelper
                    .GetInstance(null).GetApplicationInfo().GetExeName() !=
                "EXCEL.EXE")
            {
                if (LicenseManager.GetInstance().GetInterval() > 50)
                {
                    SystemHelper.ShowTimedMessage(IntPtr.Zero, Resources.AddCodeTofoder_ProgramWasUsed,
                        Resources.AddCodeTofoder_ToolTip1, 0, 0,
                        3500);
                    CodeAssistantForm.ClearLog();
                    return;
                }
            }
            else if (LicenseManager.GetInstance().GetInterval() > 100)
            {
                SystemHelper.ShowTimedMessage(IntPtr.Zero, Resources.AddCodeTofoder_ProgramWasUsed,
                    Resources.AddCodeTofoder_ToolTip1, 0, 0,
                    3500);
                CodeAssistantForm.ClearLog();
                return;
            }
        }

        #endregion

        var helper = VBEHelper.GetInstance(null);
        var codePane = helper.GetActiveCodePane();
        var codeModule = helper.ActiveCodeModule;
        if (codeModule == null)
        {
            return;
        }

        if (helper.GetActiveVBProject() == null)
        {
            return;
        }

        if (helper.VBComponents == null)
        {
            return;
        }

        int startLine;
        int startColumn;
        int endLine;
        int endColumn;
        codePane.GetSelection(out startLine, out startColumn, out endLine, out endColumn);
        codeModule.ReplaceLine(startLine, lineText);
        try
        {
            if (reformat && AppContext.GetInstance().Settings.ReformatAfterReplace())
            {
                helper.函数过程排版();
            }

            // Collapses the selection to the start line and column it had before the replacement.
            // Errors here and in the layout routine are swallowed.
            codePane.SetSelection(startLine, startColumn, startLine, startColumn);
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// 获取保存路径
    /// </summary>
    /// <param name="fileName">默认文件名</param>
    /// <param name="initialDirectory">默认存储目录</param>
    /// <param name="filter">文件名侧重路径验证器</param>
    /// <returns></returns>
    internal static string ShowSaveDialog(string fileName, string initialDirectory, string filter)
    {
        using (SaveFileDialog saveFileDialog = new SaveFileDialog())
        {
            saveFileDialog.Filter = filter;
            saveFileDialog.FilterIndex = 2;
            saveFileDialog.RestoreDirectory = false;
            saveFileDialog.FileName = fileName;
            saveFileDialog.InitialDirectory = initialDirectory;
            var dr = saveFileDialog.ShowDialog();
            if (dr == DialogResult.OK)
            {
                return saveFileDialog.FileName;
            }
        }

        return string.Empty;
    }

    /// <summary>
    /// 获取保存路径
    /// </summary>
    /// <param name="fileName">默认文件名</param>
    /// <returns></returns>
    internal static string GetSaveFilePath(string fileName)
    {
        var text =
            ShowSaveDialog(
                fileName, AppConstants.AppdataDirectory,
                Resources.WorkAfterParsing);
        return text;
    }

    /// <summary>
    /// 将节点列表逐一添加到链表里面
    /// </summary>
    internal static void RebuildFlatNodeList()
    {
        TreeNodeInfo treeNodeInfo;
        flatNodes.Clear();
        foreach (var tnf in TreeNodeHelper.Instance.DlistAllTreeNodes)
        {
            treeNodeInfo = tnf;
            flatNodes.Add(treeNodeInfo);
            if (treeNodeInfo.NodeType == DBEnum.NodeType.Leaf)
            {
                continue;
            }

            var linkedList = treeNodeInfo.ChildTreeNodes;
            AddChildNodesToFlatList(linkedList);
        }
    }

    /// <summary>
    /// 分解链表下级子级节点
    /// </summary>
    /// <param name="childNodes"></param>
    private static void AddChildNodesToFlatList(LinkedList<TreeNodeInfo> childNodes)
    {
        TreeNodeInfo treeNodeInfo;
        foreach (TreeNodeInfo treeNodeInfo2 in childNodes)
        {
            treeNodeInfo = treeNodeInfo2;
            flatNodes.Add(treeNodeInfo);
            if (treeNodeInfo.NodeType == DBEnum.NodeType.Leaf)
            {
                continue;
            }

            var linkedList = treeNodeInfo.ChildTreeNodes;
            AddChildNodesToFlatList(linkedList);
        }
    }

    /// <summary>
    /// 链表数据输出为Excel格式
    /// </summary>
    internal static void ExportNodesToExcel()
    {
        #region 高级循环控制

        DateTime time;
        if (LicenseManager.GetInstance().GetLicenseInfo() == DBEnum.StateCode.ProgramCanJoyReg)
        {
            _ = RegistryTimeProbe.LatestKnownDate;
            LicenseManager.GetInstance().Save();
            MessageBox.Show(LicenseManager.DecodeValue(Resources.AddCodeTofoder_Limited));
            //您发表的是精简功能版本，暂不支持该功能导出
            CodeAssistantForm.ClearLog();
            return;
        }

        #endregion

        RebuildFlatNodeList();
        // The suggested name is this prefix plus the current time, formatted with
        // Resources.ExpressionOnclude, plus a closing bracket.
        var text = "D:\\菜单数据(";
        time = DateTime.Now;

        var filePath = GetSaveFilePath(text + time.ToString(Resources.ExpressionOnclude) + ")");
        if (filePath == string.Empty)
        {
            return;
        }

        var excelPackage = new ExcelPackage(new FileInfo(filePath));
        var excelWorksheet = excelPackage.Workbook.Worksheets.Add(
            Resources.Offices);
        var headers =
            Resources.Offices_Binding.Split(new[] {','});
        // Last index of the header list, so the headers fill columns 1 to count.
        var offices = headers.GetUpperBound(0);
        for (var i = 0; i <= offices; i++)
        {
            excelWorksheet.Cells[1, (i + 1)].Value = headers[i];
        }

        // Row 1 holds the headers, so the first node goes on row 2.
        var row = 1;
        var extraChunks = 0;
        foreach (var treeNodeInfo in flatNodes)
        {
            row++;
            excelWorksheet.Cells[row, 1].Value = GetNodeLevelName(treeNodeInfo);
            excelWorksheet.Cells[row, 2].Value = treeNodeInfo.ParentNodePath;
            // The non-short-circuit & evaluates both comparisons but gives the same result as &&.
            // These two checks overwrite column 1 for a folder directly under the root and for a
            // root-type node placed elsewhere.
            if (treeNodeInfo.ParentNodePath == Resources.RootNode &
                treeNodeInfo.NodeType == DBEnum.NodeType.BranchNode)
            {
                excelWorksheet.Cells[row, 1].Value = Resources.RecordDest;
            }

            if (treeNodeInfo.ParentNodePath != Resources.RootNode &
                treeNodeInfo.NodeType == DBEnum.NodeType.RootNode)
            {
                excelWorksheet.Cells[row, 1].Value = Resources.offsetSet;
            }

            excelWorksheet.Cells[row, 3].Value = treeNodeInfo.NodeName;
            excelWorksheet.Cells[row, 4].Value =
                EnumHelper.
                    GetDescription(treeNodeInfo
                        .CodeOwnership);
            excelWorksheet.Cells[row, 5].Value = GetCodeTypeName(treeNodeInfo);
            // Column 6 holds the first 30,000 characters, below Excel's per-cell limit of 32,767.
            excelWorksheet.Cells[row, 6].Value =
                StringHelpers.Left(treeNodeInfo.CodeContentCache, 30000);
            excelWorksheet.Cells[row, 7].Value =
                Resources.CheckVersion;
            excelWorksheet.Cells[row, 8].Value =
                Resources.TheInvention;
            excelWorksheet.Cells[row, 9].Value =
                Resources.samebody;
            excelWorksheet.Cells[row, 10].Value =
                treeNodeInfo.Description;
            excelWorksheet.Cells[row, 11].Value =
                treeNodeInfo.Tagstring;
            excelWorksheet.Cells[row, 12].Value =
                treeNodeInfo.DemoPathOrUrl;
            excelWorksheet.Cells[row, 13].Value = string.Empty;
            excelWorksheet.Cells[row, 14].Value = Resources.Listcode;
            // A 65,000-character text gives chunks of 30,000, 30,000 and 5,000. Chunk 0 is already
            // in column 6, so chunks 1 and 2 go to columns 15 and 16. Texts of 30,000 characters
            // or fewer give one chunk and add no columns.
            var chunks = SplitLongText(treeNodeInfo.CodeContentCache);
            if (chunks.Count <= 1)
            {
                continue;
            }

            // extraChunks tracks the most extra chunks any row needed, so headers are written once for
            // the widest row.
            if (chunks.Count - 1 > extraChunks)
            {
                extraChunks = chunks.Count - 1;
            }

            for (var chunk = 1; chunk < chunks.Count; chunk++)
            {
                excelWorksheet.Cells[row, (14 + chunk)].Value = chunks[chunk];
            }
        }

        // Extra headers follow the header count while the data starts at column 15, so the two
        // line up when the list has 14 entries; the first extra header then ends in "2", in column
        // 15.
        for (var column = 1; column <= extraChunks; column++)
        {
            excelWorksheet.Cells[1, headers.GetUpperBound(0) + column + 1].Value =
                Resources.offence +
                (column + 1);
        }

        // The workbook is written to the chosen path only here, after every row is filled.
        excelPackage.Save();
        excelPackage.Dispose();
        MessageBox.Show(
            Resources.EncodingSequence);
    }

    /// <summary>
    /// 长文本分行存储，防止Excel单元格长度越界
    /// </summary>
    /// <param name="content"></param>
    /// <returns></returns>
    private static List<string> SplitLongText(string content)
    {
        var list = new List<string>();
        // The text is cut into 30,000-character pieces. The start is passed 1-based (start + 1).
        // Empty text gives an empty list.
        for (var start = 0; start < content.Length; start += 30000)
        {
            list.Add(StringHelpers.Middle(content, start + 1, 30000));
        }

        return list;
    }

    /// <summary>
    /// 获取代码类型
    /// </summary>
    /// <param name="node"></param>
    /// <returns></returns>
    private static string GetCodeTypeName(TreeNodeInfo node)
    {
        var result = string.Empty;
        switch (node.CodeType)
        {
            default:
                return result;
            case DBEnum.CodeType.text:
                result = Resources.ResolutionProjectName;
                return result;
            case DBEnum.CodeType.statement:
                result = Resources.CheckVersion2;
                return result;
            case DBEnum.CodeType.FunctionOrSub:
                result = Resources.TheStatement;
                return result;
            case DBEnum.CodeType.StandardModule:
                result = Resources.RestrictedRange;
                return result;
            case DBEnum.CodeType.ClassModule:
                result = Resources.AllowRef;
                return result;
            case DBEnum.CodeType.FormModule:
                result = Resources.Authorize;
                return result;
        }
    }

    /// <summary>
    /// 获取节点层级名称
    /// </summary>
    /// <param name="treeNodeInfo"></param>
    /// <returns></returns>
    private static string GetNodeLevelName(TreeNodeInfo treeNodeInfo)
    {
        if (treeNodeInfo.NodeType == DBEnum.NodeType.BranchNode)
        {
            return Resources.offsetSet;
        }

        if (treeNodeInfo.NodeType == DBEnum.NodeType.RootNode)
        {
            return Resources.RecordDest;
        }

        return Resources.noThing;
    }

    /// <summary>
    /// 调用链表，刷新节点树状态，加载到树状菜单
    /// </summary>
    internal static void ResetTreeNodes()
    {
        TreeNodeHelper.Instance.DeleteAll();
        TreeNodeHelper.Instance.BindingNodeTable2DList(true);
    }

    #endregion

    /// <summary>
    /// 命令栏添加命令按钮
    /// </summary>
    internal void CreateCommandBars()
    {
        AddCommandBarControl(Resources.AutoCommand, Resources.file_association,
            Resources.RootNode, (CommandBar) commandControls[commandBarName], MsoControlType.msoControlButton,
            1, 642);

        AddCommandBarControl(Resources.InterestingBonuses, Resources.IntensiveFrequency,
            Resources.RootNode,
            (CommandBar) commandControls[commandBarName],
            MsoControlType.msoControlPopup, 2, 15);
        for (var i = 0; i <= commandNames.GetUpperBound(0); i++)
        {
            // Each command button's Parameter is Resources.browse plus the command name, which
            // must be unique because it becomes the commandControls key.
            AddCommandBarControl(commandNames[i],
                Resources.browse + commandNames[i],
                Resources.Ambien, (CommandBarPopup) commandControls[Resources.
                    IntensiveFrequency],
                MsoControlType.msoControlButton, 0, int.Parse(commandFaceIds[i]));
        }
    }

    /// <summary>
    /// 获取调用处的文件名及行号
    /// </summary>
    /// <returns></returns>
    internal static string GetCallerLocation()
    {
        var stackTrace =
            new StackTrace(1, true);
        var fileName = stackTrace.GetFrame(0).GetFileName();
        var fileLineNumber =
            stackTrace.GetFrame(0).GetFileLineNumber();

        return fileName + fileLineNumber;
    }

    /// <summary>
    /// The bar is shown only when it already has more than two controls. Otherwise, or if that
    /// check throws, the delay timer is started, and its tick builds the context menu. Hiding
    /// ignores any error.
    /// </summary>
    internal void SetMenuVisible(bool visible)
    {
        if (visible)
        {
            try
            {
                if (commandBar.Controls.Count > 2)
                {
                    commandBar.Visible = true;
                }
                else
                {
                    StartDelayTimer();
                }
            }
            catch (Exception)
            {
                try
                {
                    StartDelayTimer();
                }
                catch (Exception)
                {
                }
            }
        }
        else
        {
            try
            {
                commandBar.Visible = false;
            }
            catch (Exception)
            {
            }
        }
    }

    #region 菜单栏代码添加按钮的操作

    /// <summary>
    /// 菜单命令添加
    /// </summary>
    /// <param name="caption">命令栏文字内容</param>
    /// <param name="parameter">控件参数内容</param>
    /// <param name="tag">控件类型区分参数</param>
    /// <param name="commandBarObject">命令条控件对象</param>
    /// <param name="controlType">控件类型</param>
    /// <param name="popupType">弹出式控件内下拉控件的添加形式——0默认表示不弹出</param>
    /// <param name="faceId">控件显示的图标</param>
    private CommandBarControl AddCommandBarControl(string caption, string parameter, string tag,
        object commandBarObject, MsoControlType controlType, int popupType, int faceId)
    {
        object before;
        CommandBarControl commandBarControl;
        if (tag == Resources.RootNode)
        {
            var targetBar = commandBarObject as CommandBar;
            if (popupType != 0)
            {
                before = popupType;
            }
            else
            {
                before = Type.Missing;
            }

            commandBarControl = targetBar.Controls.Add(controlType, 1, Type.Missing, before, true);
        }
        else
        {
            commandBarControl = ((CommandBarPopup) commandBarObject).Controls.Add(controlType, 1, Type.Missing,
                Type.Missing, true);
        }

        commandBarControl.Caption = caption;
        commandBarControl.Tag = tag;
        commandBarControl.Parameter = parameter;
        if (controlType == MsoControlType.msoControlButton)
        {
            var commandBarButton = (CommandBarButton) commandBarControl;
            commandBarButton.Style = MsoButtonStyle.msoButtonIconAndCaption;
            commandBarButton.FaceId = faceId;
            if (((CommandBarButton) commandBarControl).Parent.Controls.Count == 1)
            {
                if (tag != Resources.Ambien)
                {
                    addinManager.HandleClickEvent(commandBarControl);
                }
            }
            else
            {
                var noButton = true;
                var controls = ((CommandBarButton) commandBarControl).Parent.Controls;
                int index;
                for (index = 1; index < controls.Count; index++)
                {
                    if (controls[index].Type == MsoControlType.msoControlButton)
                    {
                        noButton = false;
                        break;
                    }
                }

                if (noButton)
                {
                    addinManager.HandleClickEvent(commandBarControl);
                }
            }
        }

        // Hashtable.Add throws ArgumentException when the parameter is already a key, so every
        // parameter must be unique.
        commandControls.Add(parameter, commandBarControl);
        return commandBarControl;
    }

    /// <summary>
    /// 菜单按钮点击事件对象赋值函数
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="cancel"></param>
    /// <param name="handled"></param>
    private void OnCommandBarButtonClick(object sender, ref bool cancel, ref bool handled)
    {
        var commandBarControl = sender as CommandBarControl;
        if (commandBarControl != null)
        {
            if (commandBarControl.Tag == Resources.RootNode)
            {
                if (commandBarControl.Caption == Resources.AutoCommand)
                {
                    vbeHelper.ShowFrmManager();
                    return;
                }

                if (commandBarControl.Parameter.Contains("_Click"))
                {
                    vbeHelper.CallByName(commandBarControl.Caption);
                    return;
                }

                InsertCodeIntoModule(
                    TreeNodeHelper.Instance.DicNodePath[
                        commandBarControl.Tag + "," + commandBarControl.Caption]);
                return;
            }

            if (commandBarControl.Tag == Resources.Ambien)
            {
                vbeHelper.CallByName(commandBarControl.Caption);
                return;
            }

            if (commandBarControl.Tag.Contains(Resources.RootNode))
            {
                InsertCodeIntoModule(
                    TreeNodeHelper.Instance.DicNodePath[
                        commandBarControl.Tag + "," + commandBarControl.Caption]);
            }
        }
    }

    /// <summary>
    /// 开启监测鼠标移动指定菜单区域功能
    /// </summary>
    internal void StartDelayTimer()
    {
        // A new Windows Forms timer is created on each call, in place of the last one; it ticks
        // on the UI thread. The first tick stops it, so sa runs once per start.
        delayTimer?.Dispose();
        delayTimer = new System.Windows.Forms.Timer();
        // A 5 ms interval, so the menu is built almost at once after the current UI work finishes.
        delayTimer.Interval = 5;
        delayTimer.Tick += OnDelayTimerTick;
        delayTimer.Start();
    }

    /// <summary>
    /// 时钟实现监测
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void OnDelayTimerTick(object sender, EventArgs e)
    {
        // Stops the timer before building, so a slow build cannot start a second one from this
        // timer.
        delayTimer.Stop();
        delayTimer.Enabled = false;
        PrebuildContextMenu();
    }

    /// <summary>
    /// 预创建菜单项
    /// </summary>
    private void PushSpareMenuItem(int index)
    {
        spareItemStack.Push(new ToolStripMenuItem());
    }

    /// <summary>
    /// 鼠标移出菜单，但未隐藏菜单，然后移入菜单，在该菜单上停留，触发这个事件
    /// </summary>
    private void OnMenuReentered()
    {
        BuildContextMenu();
    }

    /// <summary>
    /// 预创建菜单项
    /// </summary>
    private void PushMenuItem(int index)
    {
        menuItemStack.Push(new ToolStripMenuItem());
    }

        /// <summary>
    /// Builds the menu when there is none: the commands, then the library's top level; each
    /// folder fills its submenu when it first opens.
    /// </summary>
    private void BuildContextMenu()
    {
        if (ContextMenu != null && !ContextMenu.IsDisposed) return;
        ContextMenu = new ContextMenuStrip();
        ContextMenu.Opened += OnContextMenuOpened;
        menuItemStack.Clear();
        for (var index = 0; index <= TreeNodeHelper.Instance.DicNodePath.Count; index++)
        {
            PushMenuItem(index);
        }
        BuildMenu();
        var topLevel = new ToolStripMenuItem();
        AddSubMenuItems(topLevel, TreeNodeHelper.Instance.DlistAllTreeNodes);
        ContextMenu.Items.AddRange(topLevel.DropDownItems.Cast<ToolStripItem>().ToArray());
    }

    /// <summary>Builds the menu ahead of its first use, once the library has loaded.</summary>
    private void PrebuildContextMenu()
    {
        BuildContextMenu();
    }

    /// <summary>The library was (re)loaded: the menu is built anew from it on next use.</summary>
    internal void Wb_Open()
    {
        // Drops the reference without disposing it, so the next BuildContextMenu makes a fresh
        // menu from the current library.
        ContextMenu = null;
    }

    /// <summary>Reads the library from the database again, and the menu with it.</summary>
    internal static void Reload(bool rebuildMenu)
    {
        TreeNodeHelper.Instance.BindingNodeTable2DList();
        if (rebuildMenu) LoadResources().BuildContextMenu();
    }

    #endregion
}
