/*
 * A tree node record holding a target TreeNode2, a string tag and a marked flag, each settable
 * after construction. GetKind reports 1, so code working with TreeNodeBase can tell this kind
 * apart.
 */
using System.Windows.Forms;

internal sealed class ItemRecord : TreeNodeBase
{
    private TreeNode2 target;

    private string tag;

    private bool marked;

    public TreeNode2 GetTarget()
    {
        return this.target;
    }

    public void SetTarget(TreeNode2 b)
    {
        this.target = b;
    }

    public string GetTag()
    {
        return this.tag;
    }

    public void SetTag(string b)
    {
        this.tag = b;
    }

    public bool GetMarked()
    {
        return this.marked;
    }

    public void SetMarked(bool b)
    {
        this.marked = b;
    }

    public override byte GetKind()
    {
        return 1;
    }
}
