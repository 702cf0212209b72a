/*
 * Holds a first and last index as a tree node of kind 3, read and written through plain accessors
 * that do not check whether first comes before last.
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

internal sealed class IndexRange : TreeNodeBase
{
    private int firstIndex;
    private int lastIndex;
    public int GetFirstIndex()
    {
        return this.firstIndex;
    }
    public void SetFirstIndex(int b)
    {
        this.firstIndex = b;
    }
    public int GetLastIndex()
    {
        return this.lastIndex;
    }
    public void SetLastIndex(int b)
    {
        this.lastIndex = b;
    }

    /// <summary>
    /// Kind code 3 sets this node apart from other TreeNodeBase subclasses such as ModuleState,
    /// which returns 2.
    /// </summary>
    public override byte GetKind()
    {
        return 3;
    }
}
