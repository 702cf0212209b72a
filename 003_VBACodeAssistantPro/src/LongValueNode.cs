/// <summary>
/// Holds one long as a DataValue with Kind 7. BoxedValue returns the long boxed. Its setter gives
/// ulong, float and double inputs direct casts, and hands everything else to Convert.ToInt64.
/// CopyFrom copies the source's Tag, then reads the source through the class matching its Kind and
/// widens or narrows the result to long. Clone makes a separate node with the same value and Tag.
/// </summary>
internal sealed class LongValueNode : DataValue
{
    private long longValue;

    public long LongValue
    {
        get { return longValue; }
        set { longValue = value; }
    }

    public override object BoxedValue
    {
        get { return LongValue; }
        set
        {
            // A direct cast is used for ulong instead of Convert.ToInt64, which throws
            // OverflowException for values above long.MaxValue.
            if (value is ulong)
            {
                LongValue = (long)(ulong)value;
                return;
            }
            // Floating inputs are cast, which truncates toward zero: 2.7 becomes 2 and -2.7
            // becomes -2. Convert.ToInt64 would instead round 2.7 to 3.
            if (value is float)
            {
                LongValue = (long)(float)value;
                return;
            }
            if (value is double)
            {
                LongValue = (long)(double)value;
                return;
            }
            LongValue = System.Convert.ToInt64(value);
        }
    }

    public override DataValue Clone()
    {
        LongValueNode copy = new LongValueNode();
        copy.LongValue = longValue;
        copy.Tag = Tag;
        return copy;
    }

    public override int Kind
    {
        get { return 7; }
    }

    public override DataValue CopyFrom(DataValue source)
    {
        Tag = source.Tag;
        switch (source.Kind)
        {
            case 19:
                // Convert.ToByte maps true to 1 and false to 0 before widening to long.
                LongValue = (long)System.Convert.ToByte(((BooleanValue)source).GetBool());
                break;

            case 10:
                LongValue = (long)((ByteDataValue)source).ReadByte();
                break;

            case 13:
                LongValue = (long)((ShortVariant)source).GetShort();
                break;

            case 8:
                LongValue = (long)((IntegerValue)source).GetInt();
                break;

            case 4:
                LongValue = (long)((SByteValue)source).GetSByte();
                break;

            case 20:
                LongValue = (long)((DecimalCell)source).GetValue();
                break;

            case 2:
                LongValue = (long)((DoubleValue2)source).GetValue();
                break;

            case 7:
                LongValue = ((LongValueNode)source).LongValue;
                break;

            case 11:
                LongValue = (long)((UInt64DataValue)source).ReadUInt64();
                break;

            case 22:
                // This path goes through Convert.ToInt64 on a boxed object instead of a cast, so
                // it follows Convert's rules for the boxed type.
                LongValue = System.Convert.ToInt64((object)((DoubleValue)source).GetValue());
                break;

            case 5:
                LongValue = System.Convert.ToInt64(((ValueBox2)source).GetValue());
                break;

            case 15:
                LongValue = (long)((IntPtrValue)source).GetValue();
                break;

            case 18:
                // The unsigned native value is widened to ulong first, then cast to long.
                LongValue = (long)(ulong)((UnsignedNativeValueNode)source).NativeValue;
                break;

            case 21:
                LongValue = (long)((ExtendedCell)source).GetValue();
                break;

            case 12:
                LongValue = (long)((CharValue)source).GetValue();
                break;

            case 3:
            case 6:
            case 9:
            case 14:
            case 16:
            case 17:
            default:
                // Unsupported kinds throw after Tag has already been copied from the source.
                throw new System.ArgumentOutOfRangeException();
        }
        return this;
    }
}
