/*
 * Holds a 16-bit signed integer as a value of kind 13 and converts other values into it. The Value
 * setter narrows boxed numbers of several types. CopyFrom reads the typed value out of another
 * value class, chosen by its Kind. Most paths use casts, so out-of-range numbers wrap or truncate
 * instead of failing. The Convert paths round instead, and throw when the value is out of range.
 */
using System;

internal sealed class ShortVariant : DataValue
{
    private short value;

    public short GetShort()
    {
        return this.value;
    }

    public void SetShort(short arg_value_0)
    {
        this.value = arg_value_0;
    }

    public override object Value
    {
        get
        {
            return (object)this.GetShort();
        }
        set
        {
            // A boxed number unboxes only to its exact type, so each type is tested before its
            // cast. Integer casts keep the low 16 bits (int 70000 becomes 4464), and floating
            // casts drop the fraction (3.9 becomes 3).
            if (value is int)
            {
                this.SetShort((short)(int)value);
                return;
            }
            if (value is long)
            {
                this.SetShort((short)(long)value);
                return;
            }
            if (value is ushort)
            {
                this.SetShort((short)(ushort)value);
                return;
            }
            if (value is uint)
            {
                this.SetShort((short)(uint)value);
                return;
            }
            if (value is ulong)
            {
                this.SetShort((short)(ulong)value);
                return;
            }
            if (value is float)
            {
                this.SetShort((short)(float)value);
                return;
            }
            if (value is double)
            {
                this.SetShort((short)(double)value);
                return;
            }
            // Other inputs, such as short, byte, decimal, bool or numeric strings, go through
            // Convert.ToInt16. It rounds half to even (decimal 2.5 gives 2), returns 0 for null
            // and throws OverflowException when out of range.
            this.SetShort(Convert.ToInt16(value));
        }
    }

    public override DataValue Duplicate()
    {
        ShortVariant val = new ShortVariant();
        val.SetShort(this.value);
        val.bno(this.bno());
        return val;
    }

    public override int Kind
    {
        get
        {
            return 13;
        }
    }

    public override DataValue CopyFrom(DataValue arg_source_0)
    {
        this.bno(arg_source_0.bno());
        switch (arg_source_0.Kind)
        {
            case 19:
                {
                    // Convert.ToByte turns true into 1 and false into 0.
                    this.SetShort((short)Convert.ToByte(((BooleanValue)arg_source_0).GetBool()));
                    break;
                }
            case 10:
                {
                    this.SetShort((short)((ByteDataValue)arg_source_0).ReadByte());
                    break;
                }
            case 4:
                {
                    this.SetShort((short)((SByteValue)arg_source_0).GetSByte());
                    break;
                }
            case 13:
                {
                    this.SetShort(((ShortVariant)arg_source_0).GetShort());
                    break;
                }
            case 8:
                {
                    this.SetShort((short)((IntegerValue)arg_source_0).GetInt());
                    break;
                }
            case 7:
                {
                    this.SetShort((short)((LongValueNode)arg_source_0).LongValue());
                    break;
                }
            case 22:
                {
                    // Unlike the casts around it, this path rounds, and it throws
                    // OverflowException when the value does not fit in a short.
                    this.SetShort(Convert.ToInt16((object)((DoubleValue)arg_source_0).bab()));
                    break;
                }
            case 20:
                {
                    this.SetShort((short)((DecimalCell)arg_source_0).ank());
                    break;
                }
            case 2:
                {
                    this.SetShort((short)((DoubleValue2)arg_source_0).bjl());
                    break;
                }
            case 11:
                {
                    this.SetShort((short)((UInt64DataValue)arg_source_0).ReadUInt64());
                    break;
                }
            case 12:
                {
                    this.SetShort((short)((CharValue)arg_source_0).ani());
                    break;
                }
            case 21:
                {
                    this.SetShort((short)((ExtendedCell)arg_source_0).bjj());
                    break;
                }
            case 15:
                {
                    // In a 64-bit process, the IntPtr-to-int conversion throws OverflowException
                    // for values beyond int range. Values that fit are then cut to their low 16
                    // bits.
                    this.SetShort((short)(int)((IntPtrValue)arg_source_0).Value());
                    break;
                }
            case 5:
                {
                    this.SetShort(Convert.ToInt16(((ValueBox2)arg_source_0).GetValue()));
                    break;
                }
            default:
                {
                    // Any kind not listed, including a source holding an array or a method, is
                    // rejected.
                    throw new ArgumentOutOfRangeException();
                }
        }

        return this;
    }
}
