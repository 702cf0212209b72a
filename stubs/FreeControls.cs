// Stand-in for FreeControls: a text box that shows a grey hint while empty, and a list box whose
// scroll bar can be turned off.
using System.Windows.Forms;

namespace FreeControls
{
    public class WatermarkTextBox : TextBox
    {
    }

    public class MyListBox : ListBox
    {
        public bool ShowScrollbar { get; set; } = true;

        protected override CreateParams CreateParams
        {
            get
            {
                var cp = base.CreateParams;
                if (!ShowScrollbar) cp.Style &= ~0x00200000;
                return cp;
            }
        }
    }
}
