/*
 * Stores one sbyte as the DataValue of kind 4. The Value setter narrows the common numeric CLR
 * types with explicit casts and passes anything else to Convert.ToSByte. CopyFrom picks a cast by
 * the source's Kind and narrows that source's number the same way. Clone and CopyFrom both carry
 * the bno value across as well.
 */
using System;

internal sealed class SByteValue : DataValue
{
	private sbyte sbyteValue;

	public sbyte GetSByte()
	{
		return sbyteValue;
	}

	public void SetSByte(sbyte b)
	{
		sbyteValue = b;
	}

	public override object Value
	{
		get
		{
			return GetSByte();
		}
		set
		{
			sbyte arg;
			// Each boxed value must be unboxed to its exact type before it can be narrowed. In an
			// unchecked context an out-of-range integer wraps, so int 200 becomes -56.
			if (value is byte)
			{
				sbyte arg2 = (sbyte)(byte)value;
				SetSByte(arg2);
				return;
			}
			if (value is short)
			{
				short num = (short)value;
				arg = (sbyte)num;
				SetSByte(arg);
				return;
			}
			if (value is int)
			{
				int num2 = (int)value;
				arg = (sbyte)num2;
				SetSByte(arg);
				return;
			}
			if (value is long)
			{
				long num3 = (long)value;
				arg = (sbyte)num3;
				SetSByte(arg);
				return;
			}
			if (value is ushort)
			{
				ushort num4 = (ushort)value;
				arg = (sbyte)num4;
				SetSByte(arg);
				return;
			}
			if (value is uint)
			{
				uint num5 = (uint)value;
				arg = (sbyte)num5;
				SetSByte(arg);
				return;
			}
			if (value is ulong)
			{
				ulong num6 = (ulong)value;
				arg = (sbyte)num6;
				SetSByte(arg);
				return;
			}
			if (value is float)
			{
				float num7 = (float)value;
				arg = (sbyte)num7;
				SetSByte(arg);
				return;
			}
			if (value is double)
			{
				double num8 = (double)value;
				arg = (sbyte)num8;
				SetSByte(arg);
				return;
			}
			// Other types, such as decimal, string or bool, go to Convert.ToSByte. It throws
			// OverflowException instead of wrapping, and it returns 0 for null.
			arg = Convert.ToSByte(value);
			SetSByte(arg);
		}
	}

	public override DataValue Clone()
	{
		SByteValue copy = new SByteValue();
		copy.SetSByte(sbyteValue);
		copy.bno(bno());
		return copy;
	}

	public override int Kind
	{
		get
		{
			return 4;
		}
	}

	public override DataValue CopyFrom(DataValue source)
	{
		// bno is copied before the Kind is checked, so an unsupported source still overwrites it
		// before the throw.
		bno(source.bno());
		switch (source.Kind)
		{
		case 4:
			SetSByte((sbyte)((SByteValue)source).GetSByte());
			break;
		case 19:
			// Convert turns true into 1 and false into 0.
			SetSByte(Convert.ToSByte(((BooleanValue)source).GetBool()));
			break;
		case 22:
			SetSByte(Convert.ToSByte(((DoubleValue)source).bab()));
			break;
		case 10:
			SetSByte((sbyte)((ByteDataValue)source).ReadByte());
			break;
		case 13:
			SetSByte((sbyte)((ShortVariant)source).GetShort());
			break;
		case 8:
			SetSByte((sbyte)((IntegerValue)source).GetInt());
			break;
		case 20:
			SetSByte((sbyte)((DecimalCell)source).ank());
			break;
		case 2:
			SetSByte((sbyte)((DoubleValue2)source).bjl());
			break;
		case 7:
			SetSByte((sbyte)((LongValueNode)source).LongValue());
			break;
		case 11:
			SetSByte((sbyte)((UInt64DataValue)source).ReadUInt64());
			break;
		case 5:
			SetSByte(Convert.ToSByte(((ValueBox2)source).GetValue()));
			break;
		case 15:
			SetSByte((sbyte)(int)((IntPtrValue)source).Value());
			break;
		case 21:
			SetSByte((sbyte)((ExtendedCell)source).bjj());
			break;
		case 12:
			SetSByte((sbyte)((CharValue)source).ani());
			break;
		default:
			// Kinds without a case, such as 14, throw.
			throw new ArgumentOutOfRangeException();
		}
		return this;
	}
}
