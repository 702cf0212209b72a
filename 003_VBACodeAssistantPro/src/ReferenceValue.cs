/*
 * Holds a DataValue reference as kind 14; CopyFrom and Clone pass on that same reference object
 * instead of copying what it points to.
 */
using System;

internal sealed class ReferenceValue : ReadOnlyValue
{
	private DataValue reference;

	public DataValue GetReference()
	{
		return reference;
	}

	public void SetReference(DataValue b)
	{
		reference = b;
	}

	public override int Kind
	{
		get
		{
			return 14;
		}
	}

	public override DataValue CopyFrom(DataValue source)
	{
		bno(source.bno());
		int num = source.Kind;
		int num2 = num;
		// Only another kind-14 value can be copied, and any other kind throws.
		if (num2 != 14)
		{
			throw new ArgumentOutOfRangeException();
		}
		SetReference(((ReferenceValue)source).GetReference());
		return this;
	}

	public override DataValue Clone()
	{
		ReferenceValue copy = new ReferenceValue();
		copy.SetReference(GetReference());
		copy.bno(bno());
		return copy;
	}
}
