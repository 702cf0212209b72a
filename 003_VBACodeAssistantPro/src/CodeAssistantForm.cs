/*
 * Defines a Windows Forms window that pairs a tree view of entries with a text editor, search box,
 * code-type combo box, address boxes, buttons and a context menu, and holds the fields those
 * controls and the entry data live in. Apart from a few accessors for the search box, editor and
 * combo box, and a small nested helper class, every method body does the same thing. It packs its
 * inputs, usually starting with the form instance, into an object array and hands that array and a
 * fixed key string to the object returned by AppResources.GetEditor(), along with
 * AppResources.GetResourceStream(). Methods without a result call crc, and methods with a result
 * call aqp and cast the returned object. Only WndProc and InitializeFields copy array slots back
 * afterwards, so only they can receive values the routine changes. The constructor fills fields
 * first and builds controls second.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using FreeControls;
using ICSharpCode.TextEditor;
using VBACodeAssistantPro;
using static VBACodeAssistantPro.DBEnum;
using static VBACodeAssistantPro.ExcelHelper;

/// <summary>
/// Sealed and internal, so it cannot be subclassed and is reachable only from within its own
/// assembly; all behaviour is reached through the public and private wrappers below rather than
/// through overridable members.
/// </summary>
internal sealed class CodeAssistantForm : Form
{
    /// <summary>
    /// Assigned from slot 0 of the array once the InitializeFields routine returns; at construction
    /// it starts as IntPtr.Zero, and that zero value is what the routine receives.
    /// </summary>
    private IntPtr _intptrWindowNext;
    private int _htmlDocX;
    /// <summary>
    /// Public and writable by any caller in the assembly; it starts false, and nothing in this body
    /// sets it, so any change comes from outside callers or from a dispatched routine holding the
    /// form instance.
    /// </summary>
    public bool IsDirty;
    /// <summary>
    /// One of the fields assigned through InitializeFields rather than InitializeComponent, so it
    /// is set before the control tree is built.
    /// </summary>
    private CheckBox cbIgnoreWsName;
    private TreeNodeInfo funcInfo;
    /// <summary>
    /// Same string-to-TreeNodeInfo shape that LoadNodeIndex, LoadNodeTable, BuildNodeTable,
    /// ReadNodeTable and QueryNodeTable return; it is assigned from slot 2 of the InitializeFields
    /// array.
    /// </summary>
    private Dictionary<string, TreeNodeInfo> hashRunLoadFile;
    private Point mouseDownPoint;
    /// <summary>
    /// Static, so a single instance is shared by every open form of this type rather than held once
    /// per window.
    /// </summary>
    private static Regex regex;
    private bool sortNameImage;
    private TreeNode tnClassModule;
    private Color tnColor;
    private TreeNode tnModule;
    private TreeNode tnUserForm;
    private TreeNode tnOther;
    /// <summary>
    /// A check box set through InitializeFields, like cbIgnoreWsName; its CheckedChanged event is
    /// handled by ViewNotValid_CheckedChanged when that handler is wired.
    /// </summary>
    private CheckBox ViewNotValid;
    /// <summary>
    /// Assigned from slot 4 of the InitializeFields array, so it holds whatever list the routine
    /// placed there, or null if it left the slot unchanged.
    /// </summary>
    private List<TreeNodeInfo> VNVList;
    private bool WaitingCreateDB;
    /// <summary>
    /// Component container field of the kind the Windows Forms designer pattern uses; it starts
    /// null here, and Dispose passes only the form and the disposing flag onward.
    /// </summary>
    private System.ComponentModel.IContainer components;
    private TextBox searchBox;
    private TableLayoutPanel mainTableLayPanel;
    private ContextMenuStrip contextMenuStrip;
    private ToolStripMenuItem copyProjObjToolStripMenuItem;
    private ToolStripMenuItem pasteProjObjToolStripMenuItem;
    /// <summary>
    /// The editor whose Text GetCodeText reads and whose content SetCodeText replaces.
    /// </summary>
    private TextEditorControlEx txtEditTextBox;
    private ToolStripMenuItem cpobjToolStripMenuItem;
    private ToolStripMenuItem cpAllToolStripMenuItem;
    private ToolStripMenuItem ppobjToolStripMenuItem;
    private ToolStripMenuItem ppAllToolStripMenuItem;
    private TableLayoutPanel tableLayoutPanel2;
    private Label lblProjObjList;
    private TreeViewEx treeViewEx1;
    /// <summary>
    /// Its item positions line up with CodeType values, because SetCodeType selects by the enum's
    /// integer value.
    /// </summary>
    private ComboBox cbCodeType;
    private TextBox txtRangeAddress;
    private Label label3;
    private Label label4;
    private Panel panel1;
    private Button btnSave;
    private Button btnRefresh;
    private Button btnCreateDB;
    private Button btnItemInsert;
    private ToolStripMenuItem bindAllToWorkbookToolStripMenuItem;
    private ToolStripMenuItem bindSelectedToWorksheetToolStripMenuItem;
    private Button btnHTMLViewListItem;
    private SplitContainer splitContainer1;
    private Button btnToCode;
    private ToolStripMenuItem bindSelectedToWorkbookToolStripMenuItem;
    private ToolStripMenuItem bindAllToWorksheetToolStripMenuItem;
    private LinkLabel lblDbSelected;
    private Label lblReferenceCount;
    private ListBox LbReferencedApplication;
    private Label lblReferencedApplication;
    private ImageList imgList1_Small;
    private Button btnHtmlCode;
    private Button btnHtmlDev;
    private Button btnHtmlRef;
    /// <summary>
    /// Watermark text box from the FreeControls library; its TextChanged and Leave events map to
    /// CellAddress_TextChanged and CellAddress_Leave.
    /// </summary>
    private WatermarkTextBox tbCellAddress;

    public CodeAssistantForm()
    {
        // Runs before InitializeComponent, so the five ref fields already hold the routine's
        // values when the controls are built. Each ref argument goes in with its default
        // (IntPtr.Zero or null) and comes back from the array in the finally block.
        InitializeFields(ref _intptrWindowNext, ref cbIgnoreWsName,
            ref hashRunLoadFile, ref ViewNotValid, ref VNVList);

        // Receives only the form instance, so it works on fields already assigned by the call
        // above.
        InitializeComponent();
    }

    /// <summary>
    /// Runs once per application domain, before the first instance is created or any static member
    /// such as ParseInputItems or LoadNodeTable is used.
    /// </summary>
    static CodeAssistantForm()
    {
        // Passes null instead of an argument array, so the routine receives no arguments at all,
        // not even the form.
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "GAV59BPD4n", null);
    }

    /// <summary>
    /// Assigning Text raises the box's TextChanged event when the value differs from the current
    /// one, so this can trigger SearchBox_TextChanged if it is wired.
    /// </summary>
    public void SetSearchText(string txt)
    {
        searchBox.Text = txt;
    }

    /// <summary>
    /// Reads the editor's text at the moment of the call, so the result reflects whatever the user
    /// has typed so far.
    /// </summary>
    public string GetCodeText()
    {
        return txtEditTextBox.Text;
    }

    /// <summary>
    /// Replaces the whole editor content in one call; the false argument is handed to the editor
    /// control unchanged.
    /// </summary>
    public void SetCodeText(string txt)
    {
        txtEditTextBox.SetTextAndRefresh(txt, false);
    }

    /// <summary>
    /// Casts the enum to its integer value and uses it as a list position; for example, a member
    /// whose value is 2 selects the third item. ComboBox throws ArgumentOutOfRangeException for
    /// values below -1 or at or beyond the item count.
    /// </summary>
    public void SetCodeType(CodeType index)
    {
        cbCodeType.SelectedIndex = (int) index;
    }

    /// <summary>
    /// Receives every window message for the form; this body makes no call other than the dispatch,
    /// so all handling of the message happens inside the routine.
    /// </summary>
    protected override void WndProc(ref Message m)
    {
        // Message is a struct, so slot 1 holds a boxed copy; changes the routine makes reach the
        // caller only through the copy-back below.
        object[] objArray = new object[2] {this, m};
        try
        {
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "ib`ROBPD5>", objArray);
        }
        finally
        {
            // Being in finally, the copy-back runs even when the routine throws. If slot 1 no
            // longer holds a Message, the cast throws InvalidCastException, and that exception
            // replaces any exception already leaving the try block.
            m = (Message) objArray[1];
        }
    }

    /// <summary>
    /// Public entry point with no arguments beyond the form, so callers outside the class can ask
    /// for the tree to be refreshed.
    /// </summary>
    public void RefreshTree()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), ",Ah=:C2%F[", objArray);
    }

    internal void RefreshCodeView()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), ",Ah=:C2%FI", objArray);
    }

    private void LoadTree()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "4DetSC2%Dm", objArray);
    }

    /// <summary>
    /// The bool is boxed into the array; since nothing is copied back, the call is one-way and the
    /// caller's value never changes.
    /// </summary>
    public void SetReadOnly(bool readOnly)
    {
        object[] objArray = new object[2] {this, readOnly};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "nSN/^BPD2f", objArray);
    }

    private void OnFormLoad(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Li%$JBPD4U", objArray);
    }

    /// <summary>
    /// The int is boxed by value, so changes to slot 1 made by the routine stay in the array and
    /// never reach the caller.
    /// </summary>
    private void SetSelectedIndex(int index)
    {
        object[] objArray = new object[2] {this, index};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "3,NPOBPD2g", objArray);
    }

    private void LoadReferences()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "4DetSC2%Fu", objArray);
    }

    private void UpdateButtons()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "5Ab:VC2%F[", objArray);
    }

    private void SetBusy(bool busy)
    {
        object[] objArray = new object[2] {this, busy};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "hed7LBPD32", objArray);
    }

    /// <summary>
    /// TreeNodeInfo is passed as a reference, so the routine works on the same object the caller
    /// holds, not a copy.
    /// </summary>
    private void ShowNodeInfo(TreeNodeInfo info)
    {
        object[] objArray = new object[2] {this, info};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "rbZOkBPD52", objArray);
    }

    private void HandleAfterSelect(TreeViewEventArgs e)
    {
        object[] objArray = new object[2] {this, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "U2=ddBPD4[", objArray);
    }

    private void HandleNodeMouseClick(TreeNodeMouseClickEventArgs e)
    {
        object[] objArray = new object[2] {this, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "L2CgHBPD58", objArray);
    }

    /// <summary>
    /// Like every event handler here, it forwards the form, the sender and the event args; because
    /// event args are objects, properties the routine sets on e, such as a cancel or handled flag,
    /// are seen by the control that raised the event.
    /// </summary>
    private void TreeView_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Rr*%]BPD4s", objArray);
    }

    private void TreeView_NodeMouseDoubleClick(object sender, TreeNodeMouseClickEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "P&5)TBPD4t", objArray);
    }

    /// <summary>
    /// The node goes in as given; a null node is forwarded as null, with no check in this body.
    /// </summary>
    private void SelectNode(TreeNode node)
    {
        object[] objArray = new object[2] {this, node};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "m;6`ZBk_=]", objArray);
    }

    /// <summary>
    /// Fires on every change of the box's text, including changes made through SetSearchText.
    /// </summary>
    private void SearchBox_TextChanged(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "R;Hh[BPD53", objArray);
    }

    private void ApplySearch()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "3GiYPC2%ED", objArray);
    }

    private void Editor_MouseDown(object sender, MouseEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "ib`ROBk_=R", objArray);
    }

    private void Editor_MouseUp(object sender, MouseEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "s(uXlBk_<V", objArray);
    }

    private void CodeType_SelectedIndexChanged(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "QYgVYBPD52", objArray);
    }

    /// <summary>
    /// KeyEventArgs is shared with the text box, so setting Handled or SuppressKeyPress in the
    /// routine stops the key from being processed further.
    /// </summary>
    private void SearchBox_KeyDown(object sender, KeyEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "h/.%JBk_<%", objArray);
    }

    private void Editor_KeyDown(object sender, KeyEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "eno;CBk_<Q", objArray);
    }

    /// <summary>
    /// Static, so the array holds only the input string with no form instance. The result is cast
    /// to List&lt;InputItem&gt;: a null return stays null, while an object of any other type makes
    /// the cast throw InvalidCastException.
    /// </summary>
    public static List<InputItem> ParseInputItems(string str)
    {
        object[] objArray = new object[1] {str};
        return (List<InputItem>) AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "Tl\"[cBk_=s", objArray);
    }

    private void InsertItem_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "'5_W*Bk_=A", objArray);
    }

    /// <summary>
    /// No arguments besides the form, so the item to insert must come from the form's own state,
    /// such as the selected tree node.
    /// </summary>
    private void InsertSelectedItem()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "2/R5LC2%F*", objArray);
    }

    private void TreeView_MouseDown(object sender, MouseEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "qJC+gBk_<B", objArray);
    }

    private void SaveCode()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "2f3GNC2%G,", objArray);
    }

    private void SaveNodeTable()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "0Pt]GC2%G?", objArray);
    }

    /// <summary>
    /// The array order is form, text, level; arguments reach the routine only by position, so
    /// reordering entries changes what it receives.
    /// </summary>
    private void SetStatus(string text, int level)
    {
        object[] objArray = new object[3] {this, text, level};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "ZYaSuBk_>S", objArray);
    }

    /// <summary>
    /// One of five static loaders with the same (string, bool) signature that differ only in their
    /// key string. Each result is cast to Dictionary&lt;string, TreeNodeInfo&gt;, so a null return
    /// passes through as null and a result of another type throws InvalidCastException.
    /// </summary>
    internal static Dictionary<string, TreeNodeInfo> LoadNodeIndex(string name, bool flag)
    {
        object[] objArray = new object[2] {name, flag};
        return
            (Dictionary<string, TreeNodeInfo>)
                AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "MJ[6LBk_;k", objArray);
    }

    internal static Dictionary<string, TreeNodeInfo> LoadNodeTable(string name, bool flag)
    {
        object[] objArray = new object[2] {name, flag};
        return
            (Dictionary<string, TreeNodeInfo>)
                AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "Hu3b>BPD4'", objArray);
    }

    internal static Dictionary<string, TreeNodeInfo> BuildNodeTable(string name, bool flag)
    {
        object[] objArray = new object[2] {name, flag};
        return
            (Dictionary<string, TreeNodeInfo>)
                AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "<,HMkBPD3U", objArray);
    }

    internal static Dictionary<string, TreeNodeInfo> ReadNodeTable(string name, bool flag)
    {
        object[] objArray = new object[2] {name, flag};
        return
            (Dictionary<string, TreeNodeInfo>)
                AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "3GiYPBPD40", objArray);
    }

    internal static Dictionary<string, TreeNodeInfo> QueryNodeTable(string name, bool flag)
    {
        object[] objArray = new object[2] {name, flag};
        return
            (Dictionary<string, TreeNodeInfo>)
                AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "q/(\"fBPD2f", objArray);
    }

    /// <summary>
    /// The result is unboxed with a bool cast, so a null return throws NullReferenceException and a
    /// non-bool return throws InvalidCastException.
    /// </summary>
    private static bool MatchesName(string text, string pattern)
    {
        object[] objArray = new object[2] {text, pattern};
        return (bool) AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "aDGg5BPD3,", objArray);
    }

    /// <summary>
    /// Same shape as MatchesName: static, takes the text and the pattern in that order, and unboxes
    /// a bool result under the same cast rules.
    /// </summary>
    private static bool MatchesDescription(string text, string pattern)
    {
        object[] objArray = new object[2] {text, pattern};
        return (bool) AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "gMLhHBPD4k", objArray);
    }

    /// <summary>
    /// Runs after the tree selection has already changed; vetoing a selection can happen only in
    /// TreeView_BeforeSelect.
    /// </summary>
    private void TreeView_AfterSelect(object sender, TreeViewEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Y&/&pBPD4e", objArray);
    }

    private void TreeView_AfterExpand(object sender, TreeViewEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "UMXmeBPD5N", objArray);
    }

    private void TreeView_AfterCollapse(object sender, TreeViewEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "LM^pIBPD4>", objArray);
    }

    /// <summary>
    /// Setting CancelEdit on the shared NodeLabelEditEventArgs stops the label from entering edit
    /// mode.
    /// </summary>
    private void TreeView_BeforeLabelEdit(object sender, NodeLabelEditEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "D/F0/Bk_<d", objArray);
    }

    /// <summary>
    /// Overrides the form-level drag feedback hook; the GiveFeedbackEventArgs object is shared, so
    /// UseDefaultCursors set by the routine controls which cursor is shown during the drag.
    /// </summary>
    protected override void OnGiveFeedback(GiveFeedbackEventArgs e)
    {
        object[] objArray = new object[2] {this, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "ib`ROBk_<8", objArray);
    }

    /// <summary>
    /// Starting point of a drag from the tree; ItemDragEventArgs carries the dragged item and the
    /// mouse button.
    /// </summary>
    private void TreeView_ItemDrag(object sender, ItemDragEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "rG?FjBk_<>", objArray);
    }

    /// <summary>
    /// Whatever the routine assigns to Effect on the shared DragEventArgs decides whether the tree
    /// accepts the drag; while Effect stays None, no drop is offered.
    /// </summary>
    private void TreeView_DragEnter(object sender, DragEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "phaneBk_;p", objArray);
    }

    /// <summary>
    /// Raised repeatedly while the pointer moves over the tree, so the routine runs once for each
    /// movement event.
    /// </summary>
    private void TreeView_DragOver(object sender, DragEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "qe^4hBk_=8", objArray);
    }

    /// <summary>
    /// Takes a parent and a candidate node and unboxes a bool result; a null return throws
    /// NullReferenceException on the unboxing.
    /// </summary>
    private bool ContainsNode(TreeNode parent, TreeNode node)
    {
        object[] objArray = new object[3] {this, parent, node};
        return (bool) AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "`bfU3Bk_<M", objArray);
    }

    /// <summary>
    /// Runs only if Effect was set to something other than None during DragEnter or DragOver.
    /// </summary>
    private void TreeView_DragDrop(object sender, DragEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "b&)$7Bk_=-", objArray);
    }

    /// <summary>
    /// Source comes before target in the array, so swapping the arguments at a call site would
    /// reverse the move.
    /// </summary>
    private void MoveNode(TreeNode source, TreeNode target)
    {
        object[] objArray = new object[3] {this, source, target};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "_JO1/Bk_=L", objArray);
    }

    /// <summary>
    /// Point is a struct, so the routine receives a boxed copy and cannot change the caller's
    /// value.
    /// </summary>
    private void HighlightNodeAt(Point point)
    {
        object[] objArray = new object[2] {this, point};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "hJI.KBk_=C", objArray);
    }

    private void ScrollTreeAt(Point point)
    {
        object[] objArray = new object[2] {this, point};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "eno;CBk_=K", objArray);
    }

    /// <summary>
    /// Packs nine values in a fixed order: form, name, codeType, nodeType, code, description,
    /// parent, tag, valid. The enums and the bool are boxed, and the result is cast back to
    /// TreeNodeInfo, so a result of any other type throws InvalidCastException.
    /// </summary>
    private TreeNodeInfo CreateNodeInfo(string name, CodeType codeType, NodeType nodeType, string code,
        string description, string parent, string tag, bool valid)
    {
        object[] objArray = new object[9] {this, name, codeType, nodeType, code, description, parent, tag, valid};
        return (TreeNodeInfo) AppResources.GetEditor().aqp(AppResources.GetResourceStream(), "WGQNkBk_=7", objArray);
    }

    private void BuildTree()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "G&;,8BPD3U", objArray);
    }

    /// <summary>
    /// Forwards the name and two flags as boxed values; the order (form, name, reload, expand) is
    /// what the routine receives.
    /// </summary>
    private void LoadNodes(string name, bool reload, bool expand)
    {
        object[] objArray = new object[4] {this, name, reload, expand};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "U2=ddBk_<.", objArray);
    }

    private void ExpandDefaultNodes()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), ",].F;BPD5]", objArray);
    }

    private void ResetTreeNodes()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "jDAdQBPD5\\", objArray);
    }

    /// <summary>
    /// Public and takes no arguments, so outside callers can trigger it at any time the form
    /// exists.
    /// </summary>
    public void ClearAll()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "pMFedBPD5)", objArray);
    }

    /// <summary>
    /// Public counterpart to CreateNodeInfo that takes only name, code type and code; the other
    /// node properties are not supplied by the caller.
    /// </summary>
    public void AddNode(string name, CodeType codeType, string code)
    {
        object[] objArray = new object[4] {this, name, codeType, code};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "N,<HNBk_=0", objArray);
    }

    private void SaveNodeOrder()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "a),^4BPD3K", objArray);
    }

    private void UpdateReferenceList()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "eST2BBPD2q", objArray);
    }

    private void CreateDatabase()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "WGQNkBPD2j", objArray);
    }

    private void DeleteSelectedNode()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Z#+AsBPD4s", objArray);
    }

    private void SaveNodeInfo(TreeNodeInfo info)
    {
        object[] objArray = new object[2] {this, info};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "c>@H;BPD50", objArray);
    }

    private void DeleteNodeInfo(TreeNodeInfo info)
    {
        object[] objArray = new object[2] {this, info};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "g21_GBPD3O", objArray);
    }

    /// <summary>
    /// Setting Cancel on the shared TreeViewCancelEventArgs keeps the current node selected and
    /// stops AfterSelect from firing.
    /// </summary>
    private void TreeView_BeforeSelect(object sender, TreeViewCancelEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "=D_qoC2%Eq", objArray);
    }

    private void SaveButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "i,*@MBk_>8", objArray);
    }

    private void RefreshButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "6>^UYBPD5H", objArray);
    }

    private void InsertNodeCode(TreeNodeInfo info)
    {
        object[] objArray = new object[2] {this, info};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "X_hroBPD4h", objArray);
    }

    private void CreateDbButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "4`,(TBPD4]", objArray);
    }

    private void ItemInsertButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "j)&[PBPD4#", objArray);
    }

    private void CopyObjectMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "o5/A`BPD3r", objArray);
    }

    private void CopyAllMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "fPPMEBPD42", objArray);
    }

    private void PasteObjectMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "X_hroBPD3c", objArray);
    }

    private void PasteAllMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Uht!fBPD55", objArray);
    }

    private void CopyProjectObjectMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "MJ[6LBPD4i", objArray);
    }

    private void UpdateEditorState()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "R;Hh[BPD3^", objArray);
    }

    private void ShowHtmlView(bool show)
    {
        object[] objArray = new object[2] {this, show};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "dVWl?BPD3H", objArray);
    }

    private void PasteProjectObjectMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "RVcq\\BPD4#", objArray);
    }

    private void BindAllToWorkbookMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "ODSlRBPD3K", objArray);
    }

    private void BindSelection()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "QYgVYBPD3Z", objArray);
    }

    private void BindSelectedToWorksheetMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "ltpWYBk_<:", objArray);
    }

    private void BindSelectedToWorkbookMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "iGEINBk_=%", objArray);
    }

    private void BindAllToWorksheetMenu_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Df'B1BPD2^", objArray);
    }

    private void HtmlViewListItemButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), ">&A.qBPD3a", objArray);
    }

    /// <summary>
    /// Setting Cancel on the shared FormClosingEventArgs keeps the window open; in that case
    /// FormClosed is not raised.
    /// </summary>
    private void CodeAssistantForm_FormClosing(object sender, FormClosingEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "=`&%pC2%EH", objArray);
    }

    /// <summary>
    /// Raised only once closing can no longer be cancelled, after FormClosing has finished without
    /// cancelling.
    /// </summary>
    private void CodeAssistantForm_FormClosed(object sender, FormClosedEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), ">&A.qC2%D`", objArray);
    }

    private void ToCodeButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "5&G1UBPD4!", objArray);
    }

    private void HtmlCodeButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "r,$=iBPD49", objArray);
    }

    private void HtmlDevButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "o5/A`BPD5U", objArray);
    }

    private void HtmlRefButton_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "fPPMEBPD3(", objArray);
    }

    /// <summary>
    /// Shares its signature with OnFormLoad; each forwards with a different key, so which one runs
    /// depends on which handler is wired to the event.
    /// </summary>
    private void CodeAssistantForm_Load(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "X_hroBPD2i", objArray);
    }

    private void CodeAssistantForm_Shown(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Uht!fBPD4K", objArray);
    }

    /// <summary>
    /// Static and passes null instead of an array, so the routine receives neither the form nor any
    /// argument.
    /// </summary>
    public static void ClearLog()
    {
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "4DetSBPD5B", null);
    }

    private void CodeAssistantForm_Activated(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Mf!?MBPD3g", objArray);
    }

    private void CodeAssistantForm_Deactivate(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "RVcq\\BPD35", objArray);
    }

    private void CodeAssistantForm_Resize(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "ODSlRBPD4]", objArray);
    }

    private void ContextMenu_Opened(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "ltpWYBk_>T", objArray);
    }

    private void IgnoreWsName_CheckedChanged(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Df'B1BPD57", objArray);
    }

    private void DbSelected_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), ">&A.qC2%F:", objArray);
    }

    private void ViewNotValid_CheckedChanged(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), ">A\\7rBPD5!", objArray);
    }

    /// <summary>
    /// AfterCheck also fires for check changes made in code, so the routine can run without any
    /// user action.
    /// </summary>
    private void TreeView_AfterCheck(object sender, TreeViewEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Rr*%]BPD4;", objArray);
    }

    private void TreeView_KeyDown(object sender, KeyEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "dqru@Bk_<;", objArray);
    }

    /// <summary>
    /// When the user cancels an edit, e.Label is null; setting CancelEdit on the shared args
    /// rejects the new text.
    /// </summary>
    private void TreeView_AfterLabelEdit(object sender, NodeLabelEditEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "mVQi[Bk_<+", objArray);
    }

    /// <summary>
    /// Runs on every mouse movement over the tree, often many times a second, so each event pays
    /// for a fresh array and dispatch.
    /// </summary>
    private void TreeView_MouseMove(object sender, MouseEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "cY[Q<Bk_>R", objArray);
    }

    private void TreeView_MouseUp(object sender, MouseEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "`GKL2Bk_>I", objArray);
    }

    /// <summary>
    /// Double-clicks anywhere in the list box arrive here, including on empty space below the last
    /// item.
    /// </summary>
    private void ReferencedApplication_MouseDoubleClick(object sender, MouseEventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "_JO1/Bk_;r", objArray);
    }

    /// <summary>
    /// Raised on every keystroke in the range box, while RangeAddress_Leave runs once focus leaves
    /// it.
    /// </summary>
    private void RangeAddress_TextChanged(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "5&G1UBPD5\\", objArray);
    }

    private void RangeAddress_Leave(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "rG?FjBPD2b", objArray);
    }

    /// <summary>
    /// Counterpart of RangeAddress_TextChanged for the watermark cell box, paired with
    /// CellAddress_Leave in the same way.
    /// </summary>
    private void CellAddress_TextChanged(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "o5/A`BPD4k", objArray);
    }

    private void CellAddress_Leave(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "fkkVFBPD3M", objArray);
    }

    private void ReferencedApplication_SelectedIndexChanged(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "X_hroBPD5S", objArray);
    }

    private void SplitContainer_SplitterMoved(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "TP\\RbBPD52", objArray);
    }

    /// <summary>
    /// Raised for each change to the editor text, including replacements made through SetCodeText.
    /// </summary>
    private void Editor_TextChanged(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Mf!?MBPD2i", objArray);
    }

    private void Editor_Leave(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "RVcq\\BPD4O", objArray);
    }

    private void SearchBox_Enter(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "O_nuSBPD2d", objArray);
    }

    private void SearchBox_Leave(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "m;6`ZBk_<c", objArray);
    }

    private void ProjectObjectList_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "BPhX*BPD4:", objArray);
    }

    private void ReferenceCount_Click(object sender, EventArgs e)
    {
        object[] objArray = new object[3] {this, sender, e};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), ">A\\7rBPD4C", objArray);
    }

    /// <summary>
    /// The disposing flag is boxed one-way; this body passes only the form and the flag and makes
    /// no other call, so release of components and controls rests with the routine.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        object[] objArray = new object[2] {this, disposing};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "Uht!fBPD3,", objArray);
    }

    /// <summary>
    /// Takes no arguments besides the form, so settings are read into the form's own fields or
    /// controls.
    /// </summary>
    private void LoadSettings()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "<GcVlBk_>!", objArray);
    }

    private void SaveSettings()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "i,*@MBk_<s", objArray);
    }

    /// <summary>
    /// Static, so it gets no form instance; it receives the current field values and writes back
    /// what the routine leaves in the array.
    /// </summary>
    private static void InitializeFields(ref IntPtr wind, ref CheckBox cbIgnoreWsName,
        ref Dictionary<string, TreeNodeInfo> hashRunLoadFile, ref CheckBox viewNotValid,
        ref List<TreeNodeInfo> vNvlist)
    {
        // The slot order wind, check box, dictionary, check box, list must match the casts in the
        // finally block.
        object[] objArray = new object[5] {wind, cbIgnoreWsName, hashRunLoadFile, viewNotValid, vNvlist};
        try
        {
            AppResources.GetEditor().crc(AppResources.GetResourceStream(), "->dX=C2%GH", objArray);
        }
        finally
        {
            // The IntPtr cast unboxes, so a null in slot 0 throws NullReferenceException; the four
            // reference casts accept null and throw InvalidCastException only on the wrong type.
            // Because this runs in finally, a failing cast replaces any exception thrown by the
            // routine.
            wind = (IntPtr) objArray[0];
            cbIgnoreWsName = (CheckBox) objArray[1];
            hashRunLoadFile = (Dictionary<string, TreeNodeInfo>) objArray[2];
            viewNotValid = (CheckBox) objArray[3];
            vNvlist = (List<TreeNodeInfo>) objArray[4];
        }
    }

    /// <summary>
    /// Receives only the form and builds its controls; the constructor calls it after
    /// InitializeFields.
    /// </summary>
    private void InitializeComponent()
    {
        object[] objArray = new object[1] {this};
        AppResources.GetEditor().crc(AppResources.GetResourceStream(), "+`2+8C2%GW", objArray);
    }

    /// <summary>
    /// Marked Serializable and holds only static members plus one shared instance.
    /// </summary>
    [Serializable]
    private sealed class ConverterCache
    {
        /// <summary>
        /// A delegate from a string-keyed TreeNodeInfo pair to an InputItem; nothing in this body
        /// assigns it, so it stays null until some other code sets it.
        /// </summary>
        public static Converter<KeyValuePair<string, TreeNodeInfo>, InputItem> InputItemConverter;
        /// <summary>
        /// Created once when the nested type is first used and shared from then on.
        /// </summary>
        public static readonly ConverterCache Instance = new ConverterCache();
    }

    /// <summary>
    /// Pairs a TreeNodeInfo with an integer position; its ToString builds a display label from
    /// both.
    /// </summary>
    private sealed class NumberedNodeInfo
    {
        public TreeNodeInfo NodeInfo;
        public int Index;

        /// <summary>
        /// Leaves Index at 0, so an item made with this constructor shows index 0 in ToString.
        /// </summary>
        public NumberedNodeInfo(TreeNodeInfo tni)
        {
            NodeInfo = tni;
        }

        public NumberedNodeInfo(TreeNodeInfo tni, int i)
        {
            NodeInfo = tni;
            Index = i;
        }

        /// <summary>
        /// Joins three parts: a prefix from StringTable, Index formatted with a format string from
        /// StringTable, and the node's name. A null NodeInfo throws NullReferenceException when
        /// NodeName is read.
        /// </summary>
        public override string ToString()
        {
            return StringTable.bir(523251011) + Index.ToString(StringTable.bir(523263440)) + NodeInfo.NodeName;
        }
    }
}
