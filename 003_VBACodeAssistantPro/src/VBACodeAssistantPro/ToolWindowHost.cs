/*
 * Keeps a docked panel in the VBA editor listing the procedures of the active code module, with a
 * filter box above the list and a button beside it that forces a reload. A one-second timer polls
 * the editor through VBEHelper. When the project-and-module key changes it reloads dic and the
 * list; otherwise it only rebuilds the list when procedure names were added, removed or renamed.
 * Selecting a name scrolls the code pane to that procedure's StartLine. The shouldJumpPosition
 * flag keeps selections the code sets itself from moving the pane. Timer handlers stop the timer
 * while they work so polling never overlaps them.
 */
namespace VBACodeAssistantPro
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;
    using Microsoft.Vbe.Interop;
    using System.Linq;
    using AppContext = global::AppContext;


    [ComVisible(true)]
    public class ToolWindowHost : UserControl
    {
        private TableLayoutPanel tableLayoutPanel2;
        private TextBox textBox1;
        private Button button2;
        private ListBox listBox1;
        private Timer timer1;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Module whose procedures dic currently holds, replaced together with modulekey and dic on
        /// a reload.
        /// </summary>
        private CodeModule currentmodule;
        /// <summary>
        /// Project name and module name joined by a dot, for example "VBAProject.Module1"; a
        /// different value on a tick triggers a full reload.
        /// </summary>
        private string modulekey;
        /// <summary>
        /// Procedure name to ProcInfo for the current module; list items are these keys, and jumps
        /// read StartLine from here.
        /// </summary>
        private Dictionary<string, VBEHelper.ProcInfo> dic = new Dictionary<string, VBEHelper.ProcInfo>();

        public ToolWindowHost ()
        {
           

            this.InitializeComponent();
            // Removes the sample items the designer adds, so the list stays empty until the first
            // tick fills it.
            this.listBox1.Items.Clear();
            this.timer1.Interval = 1000;
            this.timer1.Start();
            AppContext.GetInstance().addInActivehost.GetMouseHook().SetEnabled(true);
            // The first table row follows the text box's real height, which comes from its font,
            // rather than the designer's fixed 30.
            this.tableLayoutPanel2.RowStyles[0].Height = (float)this.textBox1.Height;
        }

        private ControlHandleWindow listener;
        //初始化 窗口监视器
        public void InitListener(IntPtr handle)
        {
            // Only the first call creates the listener; later calls with another handle are
            // ignored while one exists.
            if (listener == null)
            {
                listener = new ControlHandleWindow(handle);
                listener.AddHandler(new EventHandler(OnWindowResized));
            }
        }


        public void ReleaseNativeWindowsHandle()
        {
            if (listener != null)
            {
                // Detaches the resize handler before releasing the handle; listener itself is
                // kept, so InitListener will not create a new one.
                listener.RemoveHandler(new EventHandler(OnWindowResized));
                listener.ReleaseHandle();
            }
        }

        //vbe 窗口大小改变事件
        private void OnWindowResized(object sender, EventArgs e)
        {
            AdjustSize();
        }


        protected override bool ProcessKeyPreview(ref Message m)
        {
            bool returnVal = false;


            // 处理F3
            if (m.Msg == 256)
            {
                // 按快捷键
                Keys pressedKey = (Keys)(int)m.WParam;

                if (pressedKey == Keys.F3)
                {
                    this.KeyPressed(pressedKey);
                }
            }

            // if not handled do default behaviour
            if (!returnVal)
            {
                returnVal = base.ProcessKeyPreview(ref m);
            }

            return returnVal;
        }

        // 按下按键事件
        public virtual void KeyPressed(Keys pressedKey)
        {
            // Override this in your derived class
            // to handle key-presses from VBE.
        }

        // 激活焦点
        public virtual void Activate()
        {
            // Override this in your derived class
        }



        // 添加用户控件
        public void AddUserControl(UserControl control)
        {
            // control to fill the window pane
            control.Dock = DockStyle.Fill;

            // and add it to the collection
            this.Controls.Add(control);

            // and size it correctly for the first time
            AdjustSize();
        }


        [DllImport("user32.dll")]
        private static extern IntPtr GetParent(IntPtr hWnd);


        [DllImport("user32.dll")]
        private static extern bool GetClientRect(IntPtr hWnd, ref ClientRect lpRect);


        [StructLayout(LayoutKind.Sequential)]
        private struct ClientRect
        {
            public int left;                             // x position of upper-left corner
            public int top;                              // y position of upper-left corner
            public int right;                            // x position of lower-right corner
            public int bottom;                           // y position of lower-right corner
        }

        //调整高度
        public void AdjustSize()
        {
            ClientRect hostBounds;

            hostBounds = new ClientRect();
            // Fills this control to the parent window's client area; if GetClientRect fails the
            // size is left as is, but the repaint still happens.
            if (GetClientRect(GetParent(this.Handle), ref hostBounds))
            {
                this.Size = new Size(hostBounds.right - hostBounds.left, hostBounds.bottom - hostBounds.top);
            }

            this.Invalidate(true);
        } // AdjustSize

        // 父级窗体句柄
        public IntPtr ParentHandle(out string classname)
        {
            var ptrParent = GetParent(Handle);

            StringBuilder MyText;
            // The class name is read into a 256-character buffer; longer names are cut to fit.
            MyText = new StringBuilder(256);
            WindowNative.GetClassName(ptrParent, MyText, MyText.Capacity);
            classname = MyText.ToString();

            return ptrParent;
        }

        // 爷辈窗体句柄
        public IntPtr GrandParentHandle(out string classname)
        {
            var ptrParent = GetParent(GetParent(Handle));

            StringBuilder MyText;
            MyText = new StringBuilder(256);
            WindowNative.GetClassName(ptrParent, MyText, MyText.Capacity);
            classname = MyText.ToString();

            return ptrParent;
        }

        //  设置爷辈窗体句柄对应窗体的宽度
        public void ResizeGrandParentWidth(int width)
        {
            // Names as they stand: rectParent receives the grandparent's window rectangle, and
            // rectGrandParent receives the parent's client rectangle.
            var ptrParent = GetParent(Handle);
            var ptrGrandParent = GetParent(ptrParent);
            StringBuilder MyText;
            MyText = new StringBuilder(256);
            WindowNative.GetClassName(ptrGrandParent, MyText, MyText.Capacity);
            WindowNative.Rect rectParent;
            rectParent = new WindowNative.Rect();
            WindowNative.GetWindowRect(ptrGrandParent, out rectParent);
            WindowNative.Rect rectGrandParent;
            rectGrandParent = new WindowNative.Rect();
            WindowNative.GetClientRect(ptrParent, out rectGrandParent);

            //"DockingView"
            if (MyText.ToString() == "DockingView")
            {
                WindowNative.MoveWindow(ptrGrandParent, rectParent.Left, rectParent.Top, width, rectParent.Bottom - rectParent.Top, false);
                // Refits this control to the parent after the grandparent changed width.
                AdjustSize();
            }
        }









        //************************************* 下面是 原生的 winform代码 ***********************************




        protected override void Dispose(bool disposing)
        {
            // Disposing components also disposes timer1, which was created inside that container.
            if (disposing) components?.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ToolWindowHost));
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.listBox1 = new System.Windows.Forms.ListBox();
            this.button2 = new System.Windows.Forms.Button();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.tableLayoutPanel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // textBox1
            // 
            this.textBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.textBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.textBox1.Font = new System.Drawing.Font("微软雅黑", 10.47273F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.textBox1.Location = new System.Drawing.Point(1, 1);
            this.textBox1.Margin = new System.Windows.Forms.Padding(1);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(192, 30);
            this.textBox1.TabIndex = 1;
            this.textBox1.TextChanged += new System.EventHandler(this.OnTextBox1TextChanged);
            // 
            // tableLayoutPanel2
            // 
            this.tableLayoutPanel2.ColumnCount = 2;
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.tableLayoutPanel2.Controls.Add(this.textBox1, 0, 0);
            this.tableLayoutPanel2.Controls.Add(this.listBox1, 0, 1);
            this.tableLayoutPanel2.Controls.Add(this.button2, 1, 0);
            this.tableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel2.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel2.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 2;
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel2.Size = new System.Drawing.Size(254, 445);
            this.tableLayoutPanel2.TabIndex = 2;
            this.tableLayoutPanel2.Paint += new System.Windows.Forms.PaintEventHandler(this.Panel1Paint);
            // 
            // listBox1
            // 
            this.listBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tableLayoutPanel2.SetColumnSpan(this.listBox1, 2);
            this.listBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listBox1.Font = new System.Drawing.Font("微软雅黑", 10.47273F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.listBox1.FormattingEnabled = true;
            this.listBox1.ItemHeight = 23;
            this.listBox1.Items.AddRange(new object[] {
            "一级过程",
            "二级过程",
            "三级过程",
            "四级过程"});
            this.listBox1.Location = new System.Drawing.Point(1, 31);
            this.listBox1.Margin = new System.Windows.Forms.Padding(1);
            this.listBox1.Name = "listBox1";
            this.listBox1.Size = new System.Drawing.Size(252, 413);
            this.listBox1.TabIndex = 3;
            this.listBox1.SelectedIndexChanged += new System.EventHandler(this.OnListBox1SelectedIndexChanged);
            // 
            // button2
            // 
            this.button2.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("button2.BackgroundImage")));
            this.button2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.button2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.button2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button2.Font = new System.Drawing.Font("微软雅黑", 9.163636F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.button2.Location = new System.Drawing.Point(195, 1);
            this.button2.Margin = new System.Windows.Forms.Padding(1);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(58, 28);
            this.button2.TabIndex = 2;
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new System.EventHandler(this.Button2Click);
            // 
            // timer1
            // 
            this.timer1.Tick += new System.EventHandler(this.Timer1Tick);
            // 
            // ToolWindowHost
            // 
            this.Controls.Add(this.tableLayoutPanel2);
            this.Name = "ToolWindowHost";
            this.Size = new System.Drawing.Size(254, 445);
            this.VisibleChanged += new System.EventHandler(this.ToolWindowHost_VisibleChanged);
            this.Enter += new System.EventHandler(this.ToolWindowHost_Enter);
            this.tableLayoutPanel2.ResumeLayout(false);
            this.tableLayoutPanel2.PerformLayout();
            this.ResumeLayout(false);

        }
        private void Timer1Tick(object sender, EventArgs e)
        {
            // Stopping first means a slow editor query cannot let another tick start while this
            // one runs; any exception is swallowed so polling always restarts.
            this.timer1.Stop();
            try
            {
                this.timer1_Tick(false);
            }
            catch (Exception)
            { }
            this.timer1.Start();
        }
        private void ToolWindowHost_Enter(object sender, EventArgs e)
        {

        }

        private void timer1_Tick(bool force)
        {
            VBEHelper.GetInstance().GetActiveVBProject();
            VBEHelper.GetInstance().GetActiveCodePane();
            var module = VBEHelper.GetInstance().ActiveCodeModule;

            // Example: project "VBAProject" and module "Module1" give "VBAProject.Module1";
            // switching modules or projects changes the key.
            var key = VBEHelper.GetInstance().activevbproject.Name + "." + module.Name;
            if (key != this.modulekey || force == true)
            {
                this.modulekey = key;
                this.currentmodule = module;
                this.dic = VBEHelper.GetInstance().getProcDic(this.currentmodule);

                // A full reload replaces every item and does not try to keep the earlier
                // selection.
                this.SafeInvoke(loadListboxItems);
            }
            else
            {
                try
                {
                    listShowToEdite();
                }
                catch (Exception)
                {}
            }

        }
        private void listShowToEdite()
        {
            VBEHelper.GetInstance().GetActiveVBProject();
            VBEHelper.GetInstance().GetActiveCodePane();
            var module = VBEHelper.GetInstance().ActiveCodeModule;

            Dictionary<string, VBEHelper.ProcInfo> activeDic;
            activeDic = VBEHelper.GetInstance().getProcDic(module);


            // The key collections are taken from the old dic here, before it is replaced below, so
            // the comparison still sees the old names. Example: old {A, B}, new {A, C} gives
            // difOld {B} and difNew {C}, which rebuilds the list.
            var difOld = this.dic.Keys.Except(activeDic.Keys);
            var difNew = activeDic.Keys.Except(this.dic.Keys);
            var olditemname = string.Empty;
            try
            {
                // With nothing selected, SelectedItem is null and the throw is caught, leaving
                // olditemname empty so no item matches it.
                olditemname = this.listBox1.SelectedItem.ToString();
            }
            catch (Exception)
            {}

            // Only the sets of procedure names are compared. Adding, removing or renaming a
            // procedure rebuilds the list, and a list the user filtered then loses its filter.
            // Edits that keep the names leave the list untouched; dic takes the new start lines.
            this.dic = activeDic;
            if (difOld.Count() > 0 || difNew.Count() > 0)
            {
                this.SafeInvoke(() =>
                {
                    // The selection set here does not move the code pane from where the user types.
                    shouldJumpPosition = false;
                    this.listBox1.Items.Clear();
                    foreach (var p in this.dic.Keys)
                    {
                        this.listBox1.Items.Add(p);
                        if (p == olditemname)
                        {
                            this.listBox1.SelectedIndex = this.listBox1.Items.Count - 1;
                        }
                    }

                    if (this.listBox1.Items.Count > 0 && this.listBox1.SelectedIndex < 0)
                    {
                        // If the previously selected name is gone, the last item is selected.
                        this.listBox1.SelectedIndex = this.listBox1.Items.Count - 1;

                    }
                    // Re-enabled only after the list is rebuilt, so later clicks by the user jump
                    // again.
                    shouldJumpPosition = true;
                });
            }
        }

        private void Panel1Paint(object sender, PaintEventArgs e)
        {

        }



        private void OnListBox1SelectedIndexChanged(object sender, EventArgs e)
        {
            // False only while listShowToEdite rebuilds the list.
            if (!shouldJumpPosition)
            {
                return;
            }
            // The timer is paused so a tick cannot reload dic between the lookup and the jump; a
            // missing selection or a name no longer in dic ends in the catch.
            this.timer1.Stop();
            try
            {
                VBEHelper.GetInstance().GetActiveVBProject();
                VBEHelper.GetInstance().GetActiveCodePane();
                var module = VBEHelper.GetInstance().ActiveCodeModule;
                var key = listBox1.SelectedItem.ToString();
                // The jump uses StartLine from dic, which each tick refreshes.
                module.CodePane.TopLine = this.dic[key].StartLine;
                module.CodePane.SetSelection(this.dic[key].StartLine, 1, this.dic[key].StartLine, 1);
            }
            catch (Exception)
            { }
            this.timer1.Start();
        }


        private void filterListBoxItems()
        {
            // An empty filter matches every key, since every string contains the empty string, so
            // clearing the box lists all procedures.
            var str = textBox1.Text.Trim();
            var all = this.dic.Where(p => p.Key.Contains(str));
            // Union drops entries an earlier rule already matched, so each procedure appears once,
            // with plain substring matches listed first.
            all = all.Union(this.dic.Where(p => p.Key.LookVBAStrMatch(str)));
            // The Chinese and pinyin rules run only for input made solely of lowercase ASCII
            // letters: "abc" uses them, "Abc" or "ab1" does not.
            if (Regex.IsMatch(str.Trim(), @"^[a-z]+$"))
            {
                var chinese = this.dic.Where(p => p.Key.MatchChinese(str));
                all = all.Union(chinese);
                var pinyin = this.dic.Where(p => p.Key.ToPinyin().Matchpinyin(str));
                all = all.Union(pinyin);
            }


            this.listBox1.Items.Clear();
            // The queries are lazy; Count and the loop each run the whole match chain over dic.
            if (all.Count() > 0)
            {
                foreach (var w in all)
                {
                    this.listBox1.Items.Add(w.Key);
                }
            }
        }



        private void OnTextBox1TextChanged(object sender, EventArgs e)
        {
            // Filtering runs with the timer paused, and a failure in a match rule leaves the list
            // as it stood after clearing.
            this.timer1.Stop();
            try
            {
                this.filterListBoxItems();
            }
            catch (Exception)
            { }
            this.timer1.Start();
        }

        private void Button2Click(object sender, EventArgs e)
        {
            // Clearing the text fires TextChanged, which lists every name before the forced reload
            // below.
            this.textBox1.Text = string.Empty;
            this.timer1.Stop();
            try
            {
                // Passing true forces the reload even when the module key has not changed.
                this.timer1_Tick(true);
                Microsoft.Vbe.Interop.VBProject project = null;
                VbeProjectWatcher.ExcelState.Refresh(project);
            }
            catch (Exception)
            { }
            this.timer1.Start();
        }


        private void ToolWindowHost_VisibleChanged(object sender, EventArgs e)
        {
            if(this.Visible)
            {
                // Stopping and starting again restarts the one-second wait, and the mouse hook is
                // turned back on each time the panel is shown.
                this.timer1.Stop();
                this.timer1.Start();
                AppContext.GetInstance().addInActivehost.GetMouseHook().SetEnabled(true);
            }           
        }

        /// <summary>
        /// Meant to run on the UI thread through SafeInvoke; it lists dic's keys in the
        /// dictionary's enumeration order.
        /// </summary>
        private void loadListboxItems()
        {
            this.listBox1.Items.Clear();
            foreach (var item in this.dic.Keys)
            {
                this.listBox1.Items.Add(item);
            }
        }
        /// <summary>
        /// Set to false while the code itself sets the list selection, so
        /// OnListBox1SelectedIndexChanged does not move the code pane.
        /// </summary>
        bool shouldJumpPosition = true;
        public void 停止计时()
        {
            // Counterpart to the constructor and the VisibleChanged handler: stops polling and
            // turns the mouse hook off, until the panel becomes visible again.
            this.timer1.Stop();
            AppContext.GetInstance().addInActivehost.GetMouseHook().SetEnabled(false);
        }
    }


}
