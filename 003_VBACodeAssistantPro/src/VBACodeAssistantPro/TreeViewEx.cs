/*
 * A TreeView subclass whose WndProc override forwards every message unchanged to the base control.
 */
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace VBACodeAssistantPro
{
    /// <summary>
    /// 自定义的树显示控件
    /// </summary>
    public class TreeViewEx : TreeView
    {
        protected override void WndProc(ref Message msg)
        {
            base.WndProc(ref msg);
        }
    }
}
