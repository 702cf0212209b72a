/*
 * Wraps one element of an arbitrary .NET Array, identified by an index vector, as a data node of
 * kind 16. Reads and writes go straight through to the wrapped array. Clone, CopyFrom and
 * IsEqualTo all treat the array and the index vector as shared references rather than copying
 * them.
 */
using System;

internal sealed class ArrayCell : EquatableNode
{
	public Array GetItems()
	{
		return items;
	}

	public void SetItems(Array b)
	{
		items = b;
	}

	public int[] Indices()
	{
		return indices;
	}

	public void SetIndices(int[] b)
	{
		indices = b;
	}

	/// <summary>
	/// Works for arrays of any rank because Array.GetValue/SetValue take an index vector. For
	/// example, with a 3x4 array and indices {1, 2}, this reads or writes row 1, column 2. A wrong
	/// index count or an out-of-range index throws from the Array call.
	/// </summary>
	public override object Element
	{
		get
		{
			return GetItems().GetValue(Indices());
		}
		set
		{
			GetItems().SetValue(value, Indices());
		}
	}

	/// <summary>
	/// The result is a shallow copy: the new cell points at the same array and the same indices
	/// array, so writing through either cell changes the same element. Owner and Flags are copied
	/// as well.
	/// </summary>
	public override DataValue Clone()
	{
		ArrayCell cell = new ArrayCell();
		cell.SetItems(GetItems());
		cell.SetIndices(Indices());
		cell.Owner = Owner;
		cell.Flags = Flags;
		return cell;
	}

	public override int Kind
	{
		get
		{
			return 16;
		}
	}

	/// <summary>
	/// Flags are taken from b before the kind check. A non-16 source therefore still overwrites
	/// this cell's Flags before ArgumentOutOfRangeException is thrown.
	/// </summary>
	public override DataValue CopyFrom(DataValue b)
	{
		Flags = b.Flags;
		int num = b.Kind;
		if (num == 16)
		{
			ArrayCell cell = (ArrayCell)b;
			SetItems(cell.GetItems());
			SetIndices(cell.Indices());
			Owner = cell.Owner;
		}
		else
		{
			throw new ArgumentOutOfRangeException();
		}
		return this;
	}

	/// <summary>
	/// Two cells are equal only when they wrap the very same array instance (reference comparison,
	/// not content) and ArrayUtil.ArraysEqual accepts their index vectors. Passing a node that is
	/// not an ArrayCell throws InvalidCastException at the cast.
	/// </summary>
	public override bool IsEqualTo(EquatableNode b)
	{
		ArrayCell cell = (ArrayCell)b;
		return (object)GetItems() == (object)cell.GetItems() && ArrayUtil.ArraysEqual(Indices(), cell.Indices());
	}

	private Array items;

	private int[] indices;
}
