using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace VBACodeAssistantPro.VBE
{
    /// <summary>
    /// The search box above the code library menu: typed letters, or the pinyin initials of a
    /// Chinese name, narrow a list of the library's snippets; choosing one inserts it.
    /// </summary>
    internal sealed class frmPopMenue : Form
    {
        private readonly TextBox searchBox = new TextBox { Dock = DockStyle.Top };
        private readonly ListBox results = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
        private readonly Timer monitor = new Timer { Interval = 300 };

        public frmPopMenue()
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            Controls.Add(results);
            Controls.Add(searchBox);
            Height = searchBox.Height;
            searchBox.TextChanged += (s, e) => Search(searchBox.Text);
            searchBox.KeyDown += OnSearchKey;
            results.DoubleClick += (s, e) => Choose();
            monitor.Tick += (s, e) => HideWhenMenuClosed();
        }

        internal int GetSearchBoxHeight() => searchBox.Height;

        internal void SetWidth(int width) => Width = width;

        /// <summary>Folds the result list away (true) or opens it below the search box.</summary>
        internal void 折叠搜索列表(bool fold)
        {
            results.Visible = !fold;
            Height = fold ? searchBox.Height : searchBox.Height + 200;
        }

        internal void 激活搜索框()
        {
            Activate();
            searchBox.Focus();
            searchBox.SelectAll();
        }

        /// <summary>While on, the search box goes away with the menu it belongs to.</summary>
        internal void 开关监测(bool on)
        {
            monitor.Enabled = on;
        }

        /// <summary>Lists the snippets whose name, or the pinyin initials of it, contain the text.</summary>
        internal void Search(string text)
        {
            results.BeginUpdate();
            results.Items.Clear();
            if (text.Length > 0)
            {
                foreach (var node in TreeNodeHelper.Instance.DicNodePath.Values.Where(n => n.NodeType == DBEnum.NodeType.Leaf
                    && (n.NodeName.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 || n.NodeTextPy.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0)))
                {
                    results.Items.Add(node);
                }
            }
            results.EndUpdate();
            if (results.Items.Count > 0) results.SelectedIndex = 0;
            折叠搜索列表(results.Items.Count == 0);
        }

        private void OnSearchKey(object sender, KeyEventArgs e)
        {
            switch (e.KeyCode)
            {
                case Keys.Down:
                    if (results.SelectedIndex < results.Items.Count - 1) results.SelectedIndex++;
                    e.Handled = true;
                    break;
                case Keys.Up:
                    if (results.SelectedIndex > 0) results.SelectedIndex--;
                    e.Handled = true;
                    break;
                case Keys.Return:
                    Choose();
                    e.Handled = true;
                    break;
                case Keys.Escape:
                    Hide();
                    CodeLibraryMenu.ContextMenu?.Close();
                    break;
            }
        }

        /// <summary>Inserts the chosen snippet into the active module and closes the menu.</summary>
        internal void Choose()
        {
            if (!(results.SelectedItem is TreeNodeInfo node)) return;
            Hide();
            CodeLibraryMenu.ContextMenu?.Close();
            CodeLibraryMenu.InsertCodeIntoModule(node);
        }

        private void HideWhenMenuClosed()
        {
            if (CodeLibraryMenu.ContextMenu != null && CodeLibraryMenu.ContextMenu.Visible) return;
            if (ContainsFocus) return;
            monitor.Enabled = false;
            Hide();
        }
    }
}
