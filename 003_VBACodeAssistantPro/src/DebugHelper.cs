/*
 * Calls to DebugLog compile only when the DEBUG symbol is defined; in other builds the compiler
 * removes each call together with the evaluation of its argument.
 */
using System.Windows.Forms;
using Microsoft.Vbe.Interop;
using Scripting;
using Extensibility;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
using System.Data.SQLite;
using System.Runtime.InteropServices.ComTypes;
using System.Security;

internal sealed class DebugHelper
    {
        [Conditional("DEBUG")]
        public static void DebugLog(string b)
        {
        }
    }
