using System.Windows.Forms;

namespace VBACodeAssistantPro
{
    public static class ControlExtention
    {
        public delegate void InvokeHandler();

        /// <summary>
        /// From another thread, the handler runs on the control's UI thread and the caller blocks
        /// until it finishes. On the UI thread it runs directly.
        /// </summary>
        public static void SafeInvoke(this Control control, InvokeHandler handler)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(handler);
            }
            else
            {
                handler();
            }
        }
    }
}
