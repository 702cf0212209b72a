/// <summary>
/// Holds one char as a DataValue whose Kind is 24. BoxedValue exposes the char as an object, and
/// its setter converts any input through Convert.ToChar. CopyFrom first takes the source's Tag. It
/// then switches on the source's Kind, casts the source to the matching value class, and narrows
/// that value to a char. Clone builds a separate node with the same char and Tag.
/// </summary>
internal sealed class CharValueNode : DataValue
{
    private char charValue;

    public char CharValue
    {
        get { return charValue; }
        set { charValue = value; }
    }

    public override object BoxedValue
    {
        get { return CharValue; }
        set { CharValue = System.Convert.ToChar(value); }
    }

    public override int Kind
    {
        get { return 24; }
    }

    public override DataValue CopyFrom(DataValue source)
    {
        // Tag is assigned before the switch, so a source of unsupported kind still overwrites Tag
        // before the exception is thrown.
        Tag = source.Tag;
        switch (source.Kind)
        {
            case 19:
                // A boolean source becomes char 1 for true and char 0 for false.
                CharValue = (char)(((BooleanValue)source).GetBool() ? 1 : 0);
                break;

            case 8:
                CharValue = (char)((IntegerValue)source).GetInt();
                break;

            case 7:
                CharValue = (char)((LongValueNode)source).LongValue;
                break;

            case 13:
                CharValue = (char)((ShortVariant)source).GetShort();
                break;

            case 2:
                CharValue = (char)((DoubleValue2)source).GetValue();
                break;

            case 11:
                CharValue = (char)((UInt64DataValue)source).ReadUInt64();
                break;

            case 20:
                CharValue = (char)((DecimalCell)source).GetValue();
                break;

            case 15:
                // The native integer is first narrowed to int and only then to char.
                CharValue = (char)(int)((IntPtrValue)source).GetValue();
                break;

            case 18:
                CharValue = (char)(uint)((UnsignedNativeValueNode)source).NativeValue;
                break;

            case 5:
                // The value goes through Convert.ToChar, which throws OverflowException for
                // numbers outside the char range, rather than through a cast.
                CharValue = System.Convert.ToChar(((ValueBox2)source).GetValue());
                break;

            case 4:
                CharValue = (char)((SByteValue)source).GetSByte();
                break;

            case 10:
                CharValue = (char)((ByteDataValue)source).ReadByte();
                break;

            case 24:
                CharValue = ((CharValueNode)source).CharValue;
                break;

            case 22:
                CharValue = System.Convert.ToChar((object)((DoubleValue)source).GetValue());
                break;

            case 3:
            case 6:
            case 9:
            case 12:
            case 14:
            case 16:
            case 17:
            case 21:
            case 23:
            default:
                // Each kind listed here, and any kind not named above, is refused.
                throw new System.ArgumentOutOfRangeException();
        }
        return this;
    }

    public override DataValue Clone()
    {
        CharValueNode copy = new CharValueNode();
        copy.CharValue = charValue;
        copy.Tag = Tag;
        return copy;
    }
}
