using Extensibility;
using FastLogAsync;
using Microsoft.Office.Core;
using Microsoft.Vbe.Interop;
using System;
using VBACodeAssistantPro.Extentions;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace VBACodeAssistantPro
{
    [ProgId("VBACodeAssistantPro.Connect")]
    [Guid("D0BEB934-243F-4832-9151-F91CC3517E88")]
    [ComVisible(true)]
    public partial class Connect : IDTExtensibility2
    {
        #region Private Fields
        // 声明变量.
        private Microsoft.Vbe.Interop.VBE _VBE;
        internal static Connect instance;
        private Window _ToolWindow;
        internal ToolWindowHost toolWindowHost;
        private AddIn _AddInInstance;
        //是否还可以继续检测 
        private bool _AllowTestAddIn; 
        private bool _ShownError; 
        private WindowWatcher _CBControlManager;
        private static System.Windows.Forms.Timer ShowEArrowsTimer;

        internal CommandBarPopup secondaryMenu;

        internal CommandBarPopup addInMenu;

        internal static MouseHook mouseHook;
        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        //kernel32.dll 中 ，方法为SetDllDirectory.
        private static extern bool SetDllDirectory(string lpPathName);
        /// <summary>
        /// 用SetDllDirectory方法设置查找DLL的路径。
        /// </summary>
        private static void ReplacementDllSearchPath()
        {
            // Adds the "dll" folder beside this assembly to the native DLL search path. It must
            // run before anything loads a native library from there. Failure throws Win32Exception
            // with the last Win32 error.
            if (!SetDllDirectory(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "dll")))
                throw new Win32Exception();
        }
        #endregion 
     
        #region COM接口及菜单
        /// <summary>
        /// Implements the OnConnection method of the IDTExtensibility2 interface.
        /// Receives notification that the Add-in is being loaded.
        /// </summary>
        /// <param term='application'>
        /// Root object of the host application.
        /// </param>
        /// <param term='connectMode'>
        /// Describes how the Add-in is being loaded.
        /// 描述载入插件的方式
        /// </param>
        /// <param term='addInInst'>
        /// Object representing this Add-in.
        /// </param>
        [STAThread]
        public void OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst, ref Array custom)
        {
            try
            {
                // The log folder is set first so every later log call writes there.
                var VBCDir = AppConstants.logDirectory;
                FastLogAsync.Log.LogFileDir = VBCDir;
                FastLogAsync.Log.Info($"存在日志文件夹：{VBCDir}");
                ReplacementDllSearchPath();
                // The type is looked up by name at run time, ignoring case, and throws if it is
                // absent. Any failure in this block is swallowed, so loading still continues
                // below.
                UserHelp.UserHelp.UserInit(Activator.CreateInstance(Type.GetType($"SM.SM_Class", true, true)));
                FastLogAsync.Log.Info($"输出自动注册类");

            }
            catch (Exception)
            {
            }


            // Runs even when the setup above failed. Its exceptions are logged, not rethrown, so
            // the host never sees them.
            try
            {
                OnConnection(Application, ConnectMode, AddInInst);
            }
            catch (Exception ee)
            {
                FastLogAsync.Log.Info($"类注册并输出成功" + ee.ToString());
            }
        }

        /// <summary>
        /// Implements the OnDisconnection method of the IDTExtensibility2 interface.
        /// Receives notification that the Add-in is being unloaded.
        /// </summary>
        /// <param term='disconnectMode'>
        /// Describes how the Add-in is being unloaded.
        /// </param>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        public  void OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom)
        {
            // Host shutdown and the default case clean up only when the flags allow it. A
            // user-initiated close always cleans up and runs the shutdown callback.
            switch (RemoveMode)
            {
                case ext_DisconnectMode.ext_dm_HostShutdown:
                    {
                        if (_AllowTestAddIn == false)
                        {
                            DisposeVBEAddin();
                        }
                        if (_ShownError == false)
                        {
                            RunShutdownCallback();
                        }
                        break;
                    }

                case ext_DisconnectMode.ext_dm_UserClosed:
                    {
                        DisposeVBEAddin();
                        RunShutdownCallback();
                        break;
                    }

                default:
                    {
                        if (_AllowTestAddIn == false)
                        {
                            DisposeVBEAddin();
                        }
                        if (_ShownError == false)
                        {
                            RunShutdownCallback();
                        }
                        // Any other disconnect mode tells the user the menu is gone and the editor
                        // must be restarted.
                        MessageBox.Show("辅助菜单丢失,请重启Excel VBA 编辑器.");
                        break;
                    }
            }
            // Runs on every path after the switch, so DisposeVBEAddin is reached at least once
            // whatever the mode.
            DisposeVBEAddin();
            SystemHelper.DeleteOldFiles(AppConstants.logDirectory, 15, 20);
        }

        /// <summary>
        /// Implements the OnAddInsUpdate method of the IDTExtensibility2 interface.
        /// Receives notification when the collection of Add-ins has changed.
        /// </summary>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        public void OnAddInsUpdate(ref Array custom)
        {
        }

        /// <summary>
        /// Implements the OnStartupComplete method of the IDTExtensibility2 interface.
        /// Receives notification that the host application has completed loading.
        /// </summary>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        public void OnStartupComplete(ref Array custom)
        {
            Log.Info($"Excel 主程序界面绑定回调完成");
            InitializeStartup();
        }

        /// <summary>
        /// 启动时创建菜单、打开索引数据库并启动初始化定时器.
        /// </summary>
        internal void InitializeStartup()
        {
            // With auto-update on and Excel as host, startup stops here: no menus, no index
            // database and no timer.
            if (AppContext.GetInstance().VBAWSettings.DBAutoUpdate.Value && VBEHelper.GetInstance(null).GetApplicationInfo().Description == @"Microsoft Excel")
            {
                Log.Info($"如果是新的配置文件且没有打开过VBAWorkbook直接返回");

                return;
            }

            CreateMenus();
            Log.Info($"定义菜单");
            Log.Info($"MainFunc主函数，确定默认路径为{AppConstants.DefaultDbDirectory}");

            // Opens the index database once. Later callers get the same client.
            DBHelper.Instance.GetIndexDBInstance();

            string serialNumber = AppContext.GetInstance().VBAWSettings.SerialNumber;
            LicenseManager.GetInstance().SetSerialNumber(serialNumber);

            // A 10 ms timer defers the rest of startup to the message loop, after this method has
            // returned.
            ShowEArrowsTimer = new System.Windows.Forms.Timer();
            ShowEArrowsTimer.Tick += new EventHandler(this.OnStartupTimerTick);
            ShowEArrowsTimer.Interval = 10;
            ShowEArrowsTimer.Start();
        }

        /// <summary>
        /// 启动定时器触发后完成其余初始化.
        /// </summary>
        internal void OnStartupTimerTick(object sender, EventArgs e)
        {
            // Stopped first so the remaining initialization runs exactly once.
            ShowEArrowsTimer.Stop();
            Log.Info(StringTable.GetString(523248674));
            // Order: database checks and tree data, then indenter, hidden popup, mouse hook and
            // window watcher. Watching starts only after the tool window and background task are
            // under way.
            Init();
            Log.Info(StringTable.GetString(523248763));
            VBAIndenter.Instance.Init(_VBE, StringTable.GetString(523248738), StringTable.GetString(523246517), StringTable.GetString(523246551));
            CreateHiddenPopup();
            InstallMouseHook();
            Log.Info(StringTable.GetString(523246534));
            _CBControlManager = new WindowWatcher();
            Log.Info(StringTable.GetString(523246573));
            // The tool window opens at startup only when the setting asks for it.
            if (AppContext.GetInstance().VBAWSettings.ShowToolWindow.Value)
            {
                ToggleToolWindow();
            }
            // BackgroundInit runs on a thread-pool thread, concurrently with the rest of this
            // tick.
            Task.Factory.StartNew(BackgroundInit);
            WindowHelper.GetMainPanel();
            _CBControlManager.StartWatching();
        }

        internal void RunHostCallback()
        {
            object[] args = new object[] { this };
            // Each callback runs a named entry from the embedded resource stream. This instance is
            // passed as the only argument.
            StreamEncryptor runner = CryptoProvider.GetEditor();
            Stream payload = CryptoProvider.GetResourceStream();
            runner.Run(payload, "e89)ABPD5.", args);
        }

        /// <summary>
        /// 创建隐藏的弹出式菜单窗体
        /// </summary>
        internal void CreateHiddenPopup()
        {
            //弹出式菜单
            CodeLibraryMenu.PopupForm = new VBACodeAssistantPro.VBE.frmPopMenue();
            // -10000, -10000 keeps the form off every screen until it is positioned for display.
            CodeLibraryMenu.PopupForm.Location = new System.Drawing.Point(-10000, -10000);
        }

        /// <summary>
        /// Implements the OnBeginShutdown method of the IDTExtensibility2 interface.
        /// Receives notification that the host application is being unloaded.
        /// </summary>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        public  void OnBeginShutdown(ref Array custom)
        {
            DisposeVBEAddin();
            // Disposal comes before the shutdown callback.
            RunShutdownCallback();
        }

        internal void RunShutdownCallback()
        {
            object[] args = new object[] { this };
            StreamEncryptor runner = CryptoProvider.GetEditor();
            Stream payload = CryptoProvider.GetResourceStream();
            runner.Run(payload, "W,6EjBPD5@", args);
        }

        /// <summary>
        /// 检查索引数据库并绑定代码管理器数据
        /// </summary>
        private void Init()
        {
            Log.Info($"查找5.4以下版本的VBA帮助文档");

            //检查索引数据库是否存在
            IndexDbChecker.Instance.CheckIndexDB(false);


            Log.Info($"构建编码字符表");

            //代码管理器从数据库绑定treeview的数据list
            TreeNodeHelper.Instance.BindingNodeTable2DList();

            Log.Info($"删除本次升级的中断表");
        }
        #endregion

        #region 常规代码
        /// <summary>
        /// 删除菜单栏和代码窗口中的菜单
        /// </summary>
        private void RemoveMenus()
        {
            try
            {
                VBEHelper vBEH = VBEHelper.GetInstance(null);
                CommandBarManager cbh = CommandBarManager.Initialize(null);
                cbh.RemovePopups(vBEH.ActiveMenuBar, StringTable.GetString(523246331), false);
                cbh.RemovePopups(vBEH.CodeWindowBar, StringTable.GetString(523246109), false);
            }
            catch (Exception)
            {
            }
        }

        private void CreateMenus()
        {
            try
            {
                CreateFrmPopMenu(true);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// 创建菜单
        /// </summary>
        private void CreateFrmPopMenu(bool refresh)
        {
            CommandBarButton ccb;
            VBEHelper vBE = VBEHelper.GetInstance(null);
            CommandBarManager cbh = CommandBarManager.Initialize(null);
            Translator.GetInstance(Translator.TranslationFlag.All);
            VbeAddinManager addinManager = VbeAddinManager.GetInstance(null);
            // addInMenu must exist before AddMenuButton, which adds into it.
            addInMenu = cbh.AddControl(vBE.ActiveMenuBar, StringTable.GetString(523246331), MsoControlType.msoControlPopup, 10) as CommandBarPopup;

            ccb = cbh.AddPopupButton(addInMenu, "条件编译", 1922);
            addinManager.HandleClickEvent(ccb);
            ccb = cbh.AddPopupButton(addInMenu, "重载VBA", 277);
            addinManager.HandleClickEvent(ccb);
            ccb = cbh.AddPopupButton(addInMenu, "源代码管理", 1954);
            addinManager.HandleClickEvent(ccb);
            // AddMenuButton also sets the tag, unlike the direct AddPopupButton calls above.
            AddMenuButton("重新输出控件", 1922, "重新输出控件");

            AddMenuButton("保存快捷菜单", 96, "保存快捷菜单");
            AddMenuButton("删除快捷菜单", 101, "删除快捷菜单");
            ccb = cbh.AddPopupButton(addInMenu, "切换强/弱引用", 471);
            addinManager.HandleClickEvent(ccb);
            ccb = cbh.AddPopupButton(addInMenu, "引用管理器", 451);
            addinManager.HandleClickEvent(ccb);

            AddMenuButton("配置项目", 502, "配置项目");
            AddMenuButton("更新目录", 702, "更新目录");
            AddMenuButton("创建菜单", 477, StringTable.GetString(523246072));
            AddMenuButton("FunctionManger", 1663, StringTable.GetString(523245850));
            AddMenuButton("中文本地化", 277, "中文本地化");
            AddMenuButton("注释过程", 226, StringTable.GetString(523245863));
            AddMenuButton("导出变量", 659, "导出变量");
            AddMenuButton("计算器", 1964, "计算器");
            AddMenuButton("查备份文件", 1020, "查备份文件");
            AddMenuButton("按值传参与按引用传参", 346, "按值传参与按引用传参");
            // Same caption and tag as the earlier calculator entry. Only the icon differs, 1861
            // versus 1964.
            AddMenuButton("计算器", 1861, "计算器");
            CommandBar bar = VBEHelper.GetInstance(null).ImmediateWindowBar;

            // Appended after the last existing control (Before = Count + 1). Temporary = true
            // keeps it out of the saved toolbar layout.
            ccb = (bar.Controls.Add(MsoControlType.msoControlButton, 1, Type.Missing, bar.Controls.Count + 1, true) as CommandBarButton);
            ccb.Tag = "计算器";
            ccb.FaceId = 1964;
            ccb.Caption = "计算器";
            addinManager.HandleClickEvent(ccb);

            Connect.DirListLoader.AddDirList();
            // Reached only if every menu step above succeeded. A throw leaves the flag unchanged,
            // because CreateMenus swallows it.
            _AllowTestAddIn = false;
        }

        private void RightClick_SubClick(CommandBarButton cb,ref bool CancelDefault)
        {
        }
        /// <summary>
        /// Adds a button to addInMenu. The tag given here is what tells the buttons apart, since
        /// they all share the same click handling.
        /// </summary>
        internal void AddMenuButton(string caption,int faid,string tag)
        {
            CommandBarButton cb;
            CommandBarManager cbh = CommandBarManager.Initialize(null);
            VbeAddinManager addinManager = VbeAddinManager.GetInstance(null);
            cb = cbh.AddPopupButton(addInMenu, caption, faid);
            cb.Tag = tag;
            addinManager.HandleClickEvent(cb);
        }

        /// <summary>
        /// A ref parameter can't travel through object[], so cancelDefault goes in by value. It is
        /// copied back from args[2] in finally, even when Run throws.
        /// </summary>
        internal void RunButtonCallback(CommandBarButton button, ref bool cancelDefault)
        {
            object[] args = new object[] { this, button, cancelDefault };
            StreamEncryptor runner = CryptoProvider.GetEditor();
            Stream payload = CryptoProvider.GetResourceStream();
            try
            {
                runner.Run(payload, "K5GLEBPD3b", args);
            }
            finally
            {
                cancelDefault = (bool)args[2];
            }
        }

        /// <summary>
        /// 应用菜单翻译并刷新菜单
        /// </summary>
        /// <param name="flag"></param>
        private void ApplyMenuTranslation(Translator.TranslationFlag flag)
        {
            Translator.GetInstance(Translator.TranslationFlag.All).Apply(flag);
            VBEHelper vBEH = VBEHelper.GetInstance(null);
            CommandBarManager.Initialize(null).RefreshPopups(vBEH.Commandbars.ActiveMenuBar, StringTable.GetString(523246331));
        }

        private void ConnectEventsMonitor_Click(CommandBarButton button, ref bool cancelDefault)
        {
            VBEHelper vBEH = VBEHelper.GetInstance(null);
            vBEH.GetActiveVBProject();
            VbeEventsMonitor.GetInstance().Connect(vBEH.VBComponents);
        }

        private void ConnectEventsMonitor()
        {
            VBEHelper vBEH = VBEHelper.GetInstance(null);
            vBEH.GetActiveVBProject();
            VbeEventsMonitor.GetInstance().Connect(vBEH.VBComponents);
        }

        private void ShowComboIndex(CommandBarComboBox combo)
        {
            MessageBox.Show(StringTable.GetString(523245584) + combo.ListIndex.ToString() + StringTable.GetString(523245579));
        }

        internal static void InvokeCommandHandler(CommandBarButton button, ref bool cancelDefault)
        {
            // No instance is passed here, so cancelDefault sits at index 1.
            object[] args = new object[] { button, cancelDefault };
            StreamEncryptor runner = CryptoProvider.GetEditor();
            Stream payload = CryptoProvider.GetResourceStream();
            try
            {
                runner.Run(payload, "Df'B1Bk_;s", args);
            }
            finally
            {
                cancelDefault = (bool)args[1];
            }
        }

        internal static void InvokeInitCallback()
        {
            StreamEncryptor runner = CryptoProvider.GetEditor();
            Stream payload = CryptoProvider.GetResourceStream();
            runner.Run(payload, "\\nu>'BPD3e", null);
        }

        internal void RunMenuCallback(CommandBarButton button, ref bool cancelDefault)
        {
            object[] args = new object[] { this, button, cancelDefault };
            StreamEncryptor runner = CryptoProvider.GetEditor();
            Stream payload = CryptoProvider.GetResourceStream();
            try
            {
                runner.Run(payload, "P\\k;VBPD37", args);
            }
            finally
            {
                cancelDefault = (bool)args[2];
            }
        }

        internal string GetCallbackResult()
        {
            object[] args = new object[] { this };
            return (string)CryptoProvider.GetEditor().Evaluate(CryptoProvider.GetResourceStream(), "l>:EWBk_<6", args);
        }

        private void EnterSerialNumber()
        {
            // InputBox returns an empty string on cancel, so cancelling keeps the stored serial
            // number.
            string serialNumber = Microsoft.VisualBasic.Interaction.InputBox(StringTable.GetString(523246711), StringTable.GetString(523246690), string.Empty, -1, -1);
            if (!string.IsNullOrEmpty(serialNumber))
            {
                AppContext.GetInstance().VBAWSettings.SerialNumber = serialNumber;
                // Saved at once, before the confirmation message.
                AppContext.GetInstance().Save();
                MessageBox.Show(StringTable.GetString(523244435));
            }
        }

        internal static void NotifyCallback(ModuleKind kind)
        {
            object[] args = new object[] { kind };
            StreamEncryptor runner = CryptoProvider.GetEditor();
            Stream payload = CryptoProvider.GetResourceStream();
            runner.Run(payload, "Ci+'.C2%F;", args);
        }

        /// <summary>
        /// 把代码管理器中选中的代码插入到当前代码窗口
        /// </summary>
        private void InsertCodeFromManager()
        {
            VBEHelper vBEH = VBEHelper.GetInstance(null);
            CodeAssistantForm manager = VBEHelper.frm代码管理实例;
            // When no manager form exists it is opened and nothing is inserted. The user must pick
            // code and run the command again.
            if (manager == null)
            {
                vBEH.ShowFrmManager();
                MessageBox.Show(StringTable.GetString(523244331));
                return;
            }
            // A hidden manager is shown, but unlike above, insertion still goes ahead with its
            // current code.
            if (!manager.Visible)
            {
                vBEH.ShowFrmManager();
                MessageBox.Show(StringTable.GetString(523244331));
            }
            CodePane pane = vBEH.GetActiveCodePane();
            if (pane == null)
            {
                return;
            }
            CodeModule module = vBEH.ActiveCodeModule;
            if (module == null)
            {
                return;
            }
            if (vBEH.GetActiveVBProject() == null)
            {
                return;
            }
            if (vBEH.VBComponents == null)
            {
                return;
            }
            int startLine, startColumn, endLine, endColumn;
            // Only the start line of the selection is used. The code is inserted above that line,
            // and the selected text is left in place.
            pane.GetSelection(out startLine, out startColumn, out endLine, out endColumn);
            string code = manager.GetCodeText();
            // Empty or whitespace-only code inserts nothing.
            if (!string.IsNullOrWhiteSpace(code))
            {
                module.InsertLines(startLine, code);
            }
        }

        internal void HideToolWindow()
        {
            try
            {
                _ToolWindow.Visible = false;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// 显示或隐藏工具窗口
        /// </summary>
        internal void ToggleToolWindow()
        {
            object toolHost = null;
            // After the first call the window is only shown or hidden, never created again.
            if (_ToolWindow != null)
            {
                if (_ToolWindow.Visible)
                {
                    _ToolWindow.Visible = false;
                    return;
                }
                _ToolWindow.Visible = true;
                toolWindowHost.AdjustSize();
                toolWindowHost.Focus();
                return;
            }
            VBEHelper vBEH = VBEHelper.GetInstance(null);
            // CreateToolWindow hands back the hosted control through toolHost. It must be a
            // ToolWindowHost or the lines below throw.
            _ToolWindow = vBEH.VBEWindows.CreateToolWindow(_AddInInstance, StringTable.GetString(523244217), "更新目录", StringTable.GetString(523244242), ref toolHost);
            toolWindowHost = toolHost as ToolWindowHost;
            _ToolWindow.Visible = true;
            // Two levels up from the host is the frame whose class and size are checked.
            IntPtr hostParent = WindowNative.GetParent(toolWindowHost.Handle);
            IntPtr frame = WindowNative.GetParent(hostParent);
            StringBuilder className = new StringBuilder(256);
            WindowNative.GetClassName(frame, className, className.Capacity);
            WindowNative.Rect frameRect;
            WindowNative.GetWindowRect(frame, out frameRect);
            int width = frameRect.Right - frameRect.Left;
            int height = frameRect.Bottom - frameRect.Top;
            if (className.ToString() == StringTable.GetString(523244261))
            {
                // A frame smaller than 300 px in either direction is moved to (400, 150) and
                // resized to 580 × 530, without repainting.
                if (width < 300 || height < 300)
                {
                    WindowNative.MoveWindow(frame, 400, 150, 580, 530, false);
                }
            }
            toolWindowHost.AdjustSize();
            toolWindowHost.Activate();
            toolWindowHost.Focus();
            toolWindowHost.InitListener(hostParent);
        }

        private void ShowRunningInstance()
        {
            VBEHelper vBEH = VBEHelper.GetInstance(null);
            WindowLocator locator = new WindowLocator();
            ReferenceEntry appInfo = vBEH.GetApplicationInfo();
            string caption = vBEH.MainWindow.Caption;
            if (caption.Contains(StringTable.GetString(523244045)))
            {
                // Only the first space-separated word after the first 42 characters is used as the
                // caption to match.
                caption = caption.Substring(42);
                caption = caption.Split(new char[] { ' ' })[0];
            }
            object application;
            if (locator.FindRunningInstance(appInfo.FullPath, appInfo.Name, appInfo.Guid, caption, out application))
            {
                object value = application.GetType().InvokeMember(StringTable.GetString(523244126), BindingFlags.GetProperty, null, application, null);
                MessageBox.Show(StringTable.GetString(523244113) + value.ToString());
                return;
            }
            MessageBox.Show(StringTable.GetString(523243926));
        }

        /// <summary>
        /// A failure here is swallowed. The add-in keeps running without the mouse shortcuts.
        /// </summary>
        private void InstallMouseHook()
        {
            try
            {
                // Cleared first so a failed construction does not leave the previous hook in
                // place.
                mouseHook = null;
                mouseHook = new MouseHook(new IntPtr(_VBE.MainWindow.HWnd));
                mouseHook.Start(new MouseEventHandler(this.OnMouseHookEvent));
            }
            catch (Exception)
            {
            }
        }

        internal void ReloadCodeManager()
        {
            try
            {
                // The hook is paused while the menu opens and resumed afterwards. The try blocks
                // let the menu show even when no hook exists.
                mouseHook.Stop();
            }
            catch (Exception)
            {
            }
            // DoEvents drains pending messages before and after showing the menu.
            System.Windows.Forms.Application.DoEvents();
            CodeLibraryMenu.LoadResources().ShowMenuAtCursor();
            System.Windows.Forms.Application.DoEvents();
            try
            {
                mouseHook.Start();
            }
            catch (Exception)
            {
            }
        }

        internal void ShowCodeManager()
        {
            // Without the middle-click menu setting, the manager opens directly and the hook keeps
            // running.
            if (!AppContext.GetInstance().VBAWSettings.MiddleClickMenu.Value)
            {
                VBEHelper.GetInstance(null).ShowFrmManager();
                return;
            }
            // Requires mouseHook to be set, since Stop and Start are called without a guard.
            mouseHook.Stop();
            System.Windows.Forms.Application.DoEvents();
            VBEHelper.GetInstance(null).ShowFrmManager();
            System.Windows.Forms.Application.DoEvents();
            mouseHook.Start();
        }

        internal void RefreshCodeManager()
        {
            mouseHook.Stop();
            System.Windows.Forms.Application.DoEvents();
            CodeLibraryMenu.LoadResources().ShowSearchAtCaret();
            System.Windows.Forms.Application.DoEvents();
            mouseHook.Start();
        }

        private void OnMouseHookEvent(object sender, MouseEventArgs e)
        {
            // Exceptions are swallowed so none escapes the hook callback.
            try
            {
                // Clicks count only while the VBE main window is in the foreground.
                if (WindowNative.GetForegroundWindow() == new IntPtr(_VBE.MainWindow.HWnd))
                {
                    if (e.Button == MouseButtons.Middle && e.Clicks == 1)
                    {
                        if (AppContext.GetInstance().VBAWSettings.MiddleClickMenu.Value)
                        {
                            ReloadCodeManager();
                        }
                    }
                    else if (e.Button == MouseButtons.Left && e.Clicks == 1 && WindowHelper.GetMainPanel().Visible && !WindowHelper.GetMainPanel().IsPinned())
                    {
                        WindowHelper.GetMainPanel().Visible = false;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        internal static void ShowProcessInfo()
        {
            int processId = Process.GetCurrentProcess().Id;
            string query = string.Format(StringTable.GetString(523243949), processId);
            uint parentId;
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(StringTable.GetString(523251570), query))
            using (ManagementObjectCollection results = searcher.Get())
            using (ManagementObjectCollection.ManagementObjectEnumerator enumerator = results.GetEnumerator())
            {
                // Only the first match is read. The parent id comes back as uint and is cast to
                // int for GetProcessById.
                enumerator.MoveNext();
                parentId = (uint)enumerator.Current[StringTable.GetString(523244011)];
            }
            Process parent = Process.GetProcessById((int)parentId);
            MessageBox.Show(string.Format(StringTable.GetString(523243793), parentId.ToString(), parent.ProcessName));
        }

                #region 加载与卸载
        /// <summary>
        /// What the editor hands over at load: the editor itself and this add-in. Primes the
        /// helpers that later code reaches without an editor (GetInstance(null), Initialize(null)).
        /// Loaded after the editor has started, the add-in starts at once, since no
        /// OnStartupComplete follows.
        /// </summary>
        private void OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst)
        {
            instance = this;
            _VBE = (Microsoft.Vbe.Interop.VBE)Application;
            _AddInInstance = AddInInst as AddIn;
            _AllowTestAddIn = true;
            VBEHelper.GetInstance(_VBE);
            VbeAddinManager.GetInstance(_VBE);
            CommandBarManager.Initialize(_VBE.CommandBars);
            VbeProjectWatcher.GetInstance(_VBE);
            if (ConnectMode == ext_ConnectMode.ext_cm_AfterStartup)
            {
                InitializeStartup();
            }
        }

        /// <summary>
        /// Undoes the load: the menus go, the hooks and click handlers are released, the tool
        /// window closes. Safe to call more than once.
        /// </summary>
        internal void DisposeVBEAddin()
        {
            RemoveMenus();
            mouseHook?.Stop();
            _CBControlManager?.StopWatching();
            ShortcutHandler.GetInstance().UninstallHook();
            KeyboardHookHandler.UnhookAll();
            VbeAddinManager.GetInstance(null)?.Dispose();
            HideToolWindow();
            ShowEArrowsTimer?.Stop();
            _AllowTestAddIn = true;
        }

        /// <summary>The mouse hook of the editor's window, which the tool window pauses while it has the mouse.</summary>
        internal MouseHook GetMouseHook() => mouseHook;

        /// <summary>
        /// The start's slow part, off the editor's thread: the code hints are read, the global
        /// shortcuts are hooked and the update check runs.
        /// </summary>
        private void BackgroundInit()
        {
            ExcelHelper.后台载入智能提示();
            ShortcutHandler.GetInstance().InstallHook();
            UpdateChecker.RunStartupCheck();
        }

        /// <summary>The code library's own command bar in the editor.</summary>
        internal static class DirListLoader
        {
            /// <summary>Sets up the library's command bar, whose controls the library keeps.</summary>
            internal static void AddDirList()
            {
                CodeLibraryMenu.LoadResources().InitializeResources();
            }
        }
        #endregion

        #endregion
    }
}
