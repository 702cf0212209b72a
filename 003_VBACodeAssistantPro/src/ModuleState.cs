/*
 * Represents a named tree node of kind 2 that records enabled and expanded flags, an array of
 * child nodes, and selected and anchor positions.
 */
using System.Windows.Forms;
using Microsoft.Vbe.Interop;
using Scripting;
using Extensibility;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
using System.Data.SQLite;
using System.Runtime.InteropServices.ComTypes;
using System.Security;

internal sealed class ModuleState : TreeNodeBase
    {
        string name;

        bool isEnabled;

        bool isExpanded;

        TreeNode2[] items;

        /// <summary>
        /// -1 means nothing is selected; the setter does not check that the index falls inside
        /// items.
        /// </summary>
        int selectedIndex = -1;

        /// <summary>
        /// Also starts at -1 and is set independently of selectedIndex.
        /// </summary>
        int anchorIndex = -1;

        public string GetName()
        {
            return name;
        }

        public void SetName(string b)
        {
            name = b;
        }

        public bool IsEnabled()
        {
            return isEnabled;
        }

        public void SetIsEnabled(bool b)
        {
            isEnabled = b;
        }

        public bool IsExpanded()
        {
            return isExpanded;
        }

        public void SetIsExpanded(bool b)
        {
            isExpanded = b;
        }

        /// <summary>
        /// Returns the stored array itself, so changes the caller makes to its elements show up in
        /// this node; null until SetItems is called.
        /// </summary>
        public TreeNode2[] GetItems()
        {
            return items;
        }

        public void SetItems(TreeNode2[] b)
        {
            items = b;
        }

        public int GetSelectedIndex()
        {
            return selectedIndex;
        }

        public void SetSelectedIndex(int b)
        {
            selectedIndex = b;
        }

        public int GetAnchorIndex()
        {
            return anchorIndex;
        }

        public void SetAnchorIndex(int b)
        {
            anchorIndex = b;
        }

        /// <summary>
        /// Kind code 2 sets this node apart from IndexRange, which returns 3.
        /// </summary>
        public override byte GetKind()
        {
            return 2;
        }
    }
