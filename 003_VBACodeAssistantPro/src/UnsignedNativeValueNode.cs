/// <summary>
/// Holds one UIntPtr as a DataValue with Kind 18. CopyFrom copies Tag, then converts the source,
/// read through the class matching its Kind, into a UIntPtr. Signed sources pass through an
/// unsigned cast first. Kinds 4, 13, 15 and 19 are refused here, although LongValueNode accepts
/// them. Clone copies the value and Tag into a new node.
/// </summary>
internal sealed class UnsignedNativeValueNode : DataValue
{
    private System.UIntPtr nativeValue;

    public System.UIntPtr NativeValue
    {
        get { return nativeValue; }
        set { nativeValue = value; }
    }

    public override DataValue Clone()
    {
        UnsignedNativeValueNode copy = new UnsignedNativeValueNode();
        copy.NativeValue = nativeValue;
        copy.Tag = Tag;
        return copy;
    }

    public override object BoxedValue
    {
        get { return NativeValue; }
        // This is an unboxing cast, so only a boxed UIntPtr is accepted. Any other boxed type
        // throws InvalidCastException.
        set { NativeValue = (System.UIntPtr)value; }
    }

    public override int Kind
    {
        get { return 18; }
    }

    public override DataValue CopyFrom(DataValue source)
    {
        Tag = source.Tag;
        switch (source.Kind)
        {
            case 18:
                NativeValue = ((UnsignedNativeValueNode)source).NativeValue;
                break;

            case 10:
                // Byte and decimal sources are narrowed to uint before becoming a UIntPtr.
                NativeValue = (System.UIntPtr)(uint)((ByteDataValue)source).ReadByte();
                break;

            case 8:
                // The int is cast to ulong before the UIntPtr conversion.
                NativeValue = (System.UIntPtr)(ulong)((IntegerValue)source).GetInt();
                break;

            case 20:
                NativeValue = (System.UIntPtr)(uint)((DecimalCell)source).GetValue();
                break;

            case 2:
                NativeValue = (System.UIntPtr)((DoubleValue2)source).GetValue();
                break;

            case 7:
                NativeValue = (System.UIntPtr)(ulong)((LongValueNode)source).LongValue;
                break;

            case 11:
                NativeValue = (System.UIntPtr)((UInt64DataValue)source).ReadUInt64();
                break;

            case 5:
                NativeValue = (System.UIntPtr)((ValueBox2)source).GetValue();
                break;

            case 21:
                NativeValue = (System.UIntPtr)(ulong)((ExtendedCell)source).GetValue();
                break;

            case 22:
                // The double path builds the UIntPtr from Convert.ToUInt64 on the boxed value.
                // That call throws OverflowException for negative or too-large input.
                NativeValue = new System.UIntPtr(System.Convert.ToUInt64((object)((DoubleValue)source).GetValue()));
                break;

            case 12:
                NativeValue = (System.UIntPtr)(ulong)((CharValue)source).GetValue();
                break;

            case 3:
            case 4:
            case 6:
            case 9:
            case 13:
            case 14:
            case 15:
            case 16:
            case 17:
            case 19:
            default:
                // Every listed or unknown kind throws, with Tag already overwritten by the
                // source's Tag.
                throw new System.ArgumentOutOfRangeException();
        }
        return this;
    }
}
