// Stand-in for the VBA editor's main window: its menu bar drawn from the command bars (a click on
// a button item is the user's click on that button) and the active code pane's code.
using System;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Core;

namespace Microsoft.Vbe.Interop
{
    internal sealed class EditorForm : Form
    {
        readonly VBE vbe;
        readonly MenuStrip menu = new MenuStrip();
        readonly TextBox code = new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Both, WordWrap = false, Font = new System.Drawing.Font("Monospace", 10) };
        readonly Timer refresh = new Timer { Interval = 500 };
        CodePane shownPane;
        int shownLines = -1;

        internal EditorForm(VBE vbe)
        {
            this.vbe = vbe;
            Width = 900;
            Height = 600;
            Controls.Add(code);
            Controls.Add(menu);
            MainMenuStrip = menu;
            refresh.Tick += (s, e) => ShowActive();
            Shown += (s, e) => { BuildMenu(); refresh.Start(); };
        }

        /// <summary>The menu strip as the menu bar now stands; popups fill as they open.</summary>
        internal void BuildMenu()
        {
            menu.Items.Clear();
            var bar = vbe.CommandBars.ActiveMenuBar;
            if (bar == null) return;
            foreach (CommandBarControl control in bar.Controls) menu.Items.Add(Item(control));
        }

        static ToolStripMenuItem Item(CommandBarControl control)
        {
            var item = new ToolStripMenuItem(control.Caption) { Tag = control, Visible = control.Visible, Enabled = control.Enabled };
            if (control is CommandBarPopup popup)
            {
                item.DropDownItems.Add(new ToolStripMenuItem("..."));
                item.DropDownOpening += (s, e) =>
                {
                    item.DropDownItems.Clear();
                    foreach (CommandBarControl child in popup.Controls) item.DropDownItems.Add(Item(child));
                };
            }
            else if (control is CommandBarButton button) item.Click += (s, e) => button.Execute();
            return item;
        }

        void ShowActive()
        {
            var pane = vbe.ActiveCodePane;
            if (pane == null) return;
            if (pane == shownPane && pane.CodeModule.CountOfLines == shownLines && code.Text == pane.CodeModule.AllText) return;
            shownPane = pane;
            shownLines = pane.CodeModule.CountOfLines;
            Text = vbe.MainWindow.Caption + " - [" + pane.Window.Caption + "]";
            code.Text = pane.CodeModule.AllText;
        }
    }

    public partial class CodeModule
    {
        internal string AllText => string.Join("\r\n", AllLines);
    }
}
