/*
 * Data node of kind 5 that holds a single object reference and exposes it through Value.
 */
using System;

internal sealed class ValueBox2 : DataValue
{
	public object GetValue()
	{
		return boxed;
	}

	public void SetValue(object b)
	{
		boxed = b;
	}

	public override object Value
	{
		get
		{
			return GetValue();
		}
		set
		{
			SetValue(value);
		}
	}

	public override int Kind
	{
		get
		{
			return 5;
		}
	}

	/// <summary>
	/// Unlike a kind check, this accepts any DataValue: it copies Flags and whatever b.Value
	/// returns. Reference-type values end up shared with b.
	/// </summary>
	public override DataValue CopyFrom(DataValue b)
	{
		Flags = b.Flags;
		SetValue(b.Value);
		return this;
	}

	/// <summary>
	/// The boxed object is not duplicated. The clone holds the same reference plus a copy of Flags.
	/// </summary>
	public override DataValue Clone()
	{
		ValueBox2 box = new ValueBox2();
		box.SetValue(boxed);
		box.Flags = Flags;
		return box;
	}

	private object boxed;
}
