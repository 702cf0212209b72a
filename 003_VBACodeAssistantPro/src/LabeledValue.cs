/*
 * Pairs a display label with an arbitrary object value, so anything that renders the object
 * through ToString shows the label while the value stays retrievable through GetValue.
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

internal sealed class LabeledValue
    {
        string label;
        object value;

        public LabeledValue(string b, object e)
        {
            SetValue(e);
            SetLabel(b);
        }

        public string GetLabel()
        {
            return label;
        }

        public void SetLabel(string b)
        {
            label = b;
        }

        public object GetValue()
        {
            return value;
        }

        public void SetValue(object b)
        {
            value = b;
        }

        /// <summary>
        /// Returns the label rather than the value, so a null label yields null text.
        /// </summary>
        public override string ToString()
        {
            return GetLabel();
        }
    }
