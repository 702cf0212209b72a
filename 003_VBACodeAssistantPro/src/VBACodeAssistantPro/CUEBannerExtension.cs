using System;
using System.Text;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace VBACodeAssistantPro
{
    public static class CUEBannerExtension
    {
        /// <summary>
        /// Field order and types must match the native structure GetComboBoxInfo fills, because it
        /// is laid out sequentially exactly as declared.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct ComboBoxInfo
        {
            public UInt32 CbSize;
            public ScreenRect ItemRect;
            public ScreenRect ButtonRect;
            public UInt32 ButtonState;
            public IntPtr ComboBoxHandle;
            public IntPtr ItemHandle;
            public IntPtr EditHandle;
        }

        /// <summary>
        /// Four ints in the native RECT order. Changing their order or size shifts every later
        /// field of ComboBoxInfo.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct ScreenRect
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        const int CB_SETCUEBANNER = 5377;
        const int CB_GETCUEBANNER = 5378;

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        private static extern Int32 SendMessage(IntPtr tHwnd, int tMsg, int wParam, [MarshalAs(UnmanagedType.LPWStr)]string lParam);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern bool SendMessage(IntPtr tHwnd, int tMsg, StringBuilder s, int lParam);

        [DllImport("user32.dll")]
        private static extern bool GetComboBoxInfo(IntPtr hWnd, ref ComboBoxInfo pcbi);

        /// <summary>
        /// Sets a watermark on the <see cref="TextBox"/>.
        /// </summary>
        public static void SetWatermark(this TextBox textBox, string watermark)
        {
            SendMessage(textBox.Handle, CB_SETCUEBANNER, 0, watermark);
        }

        /// <summary>
        /// Sets a watermark on the <see cref="ComboBox"/>.
        /// </summary>
        public static void SetWatermark(this ComboBox textBox, string watermark)
        {
             // The banner goes to the combo's item child window, not to the combo handle itself.
             var CBinfo = GetComboBoxInfo(textBox);
             SendMessage(CBinfo.ItemHandle, CB_SETCUEBANNER, 0, watermark);
        }

        /// <summary>
        /// Removes the watermark from the <see cref="ComboBox"/>.
        /// </summary>
        public static void ClearWatermark(this ComboBox textBox)
        {
            var CBinfo = GetComboBoxInfo(textBox);
            SendMessage(CBinfo.ItemHandle, CB_SETCUEBANNER, 0, string.Empty);
        }
        /// <summary>
        /// Combo boxes take the banner on their item window. Any other control takes it on its own
        /// handle.
        /// </summary>
        public static void SetCueText(Control control, string text)
        {
            if (control is ComboBox)
            {
                var CBinfo = GetComboBoxInfo(control);
                SendMessage(CBinfo.ItemHandle, CB_SETCUEBANNER, 0, text);
                return ;
            }
            else
            {
                SendMessage(control.Handle, CB_SETCUEBANNER, 0, text);
            }
        }

        /// <summary>
        /// CbSize must be set before the call, or the native function does not fill the structure.
        /// The return value is ignored, so on failure the handles stay IntPtr.Zero.
        /// </summary>
        private static ComboBoxInfo GetComboBoxInfo(Control b)
        {
            var CBinfo = new ComboBoxInfo();
            CBinfo.CbSize = (uint)Marshal.SizeOf(CBinfo);
            GetComboBoxInfo(b.Handle, ref CBinfo);
            return CBinfo;
        }

        /// <summary>
        /// Uses the same handle choice as SetCueText, so a banner is read from the window it was
        /// written to.
        /// </summary>
        public static string GetCueText(Control control)
        {
            StringBuilder sb = new StringBuilder(256);
            if (control is ComboBox)
            {
                var CBinfo = new ComboBoxInfo();
                CBinfo.CbSize = (uint)Marshal.SizeOf(CBinfo);
                GetComboBoxInfo(control.Handle, ref CBinfo);
                SendMessage(CBinfo.ItemHandle, CB_GETCUEBANNER, sb, sb.Capacity);
            }
            else
            {
                SendMessage(control.Handle, CB_GETCUEBANNER, sb, sb.Capacity);
            }

            return sb.ToString();
        }
    }
}
