/// <summary>
/// A tree node record of kind 4 that holds a flags byte, a parent, a label, child and sibling
/// arrays and a previous node, each behind a get/set pair with no checks. HasFlagOne and HasFlagTwo
/// test bits 0 and 1 of the flags: flags 3 sets both, and flags 2 sets only the second.
/// </summary>
internal sealed class TreeNodeData : TreeNodeBase
{
	private byte flags;
	private TreeNode2 parent;
	private string label;
	private TreeNode2[] children;
	private TreeNode2[] siblings;
	private TreeNode2 previous;

	public byte GetFlags()
	{
		return flags;
	}

	public void SetFlags(byte value)
	{
		flags = value;
	}

	public bool HasFlagOne()
	{
		return (GetFlags() & 1) != 0;
	}

	public bool HasFlagTwo()
	{
		return (GetFlags() & 2) != 0;
	}

	public TreeNode2 GetParent()
	{
		return parent;
	}

	public void SetParent(TreeNode2 value)
	{
		parent = value;
	}

	public string GetLabel()
	{
		return label;
	}

	public void SetLabel(string value)
	{
		label = value;
	}

	public TreeNode2[] GetChildren()
	{
		return children;
	}

	public void SetChildren(TreeNode2[] value)
	{
		children = value;
	}

	public TreeNode2[] GetSiblings()
	{
		return siblings;
	}

	public void SetSiblings(TreeNode2[] value)
	{
		siblings = value;
	}

	public TreeNode2 GetPrevious()
	{
		return previous;
	}

	public void SetPrevious(TreeNode2 value)
	{
		previous = value;
	}

	public override byte NodeKind()
	{
		return 4;
	}
}
