/*
 * Wraps a whole Array as a value of kind 23. Value returns the array itself, and Duplicate and
 * CopyFrom pass the same reference on, so copies share elements. CopyFrom accepts either another
 * ArrayVariant or a ValueBox2 whose stored value is an array.
 */
using System;

internal sealed class ArrayVariant : DataValue
{
    private Array array;

    public Array GetArray()
    {
        Array array = this.array;
        return array;
    }

    public void SetArray(Array arg_value_0)
    {
        this.array = arg_value_0;
    }

    public override object Value
    {
        get
        {
            Array array = this.GetArray();
            return array;
        }
        set
        {
            // Setting a value that is not an array throws InvalidCastException; null is accepted.
            this.SetArray((Array)value);
        }
    }

    public override DataValue Duplicate()
    {
        ArrayVariant val = new ArrayVariant();
        val.SetArray(this.array);
        val.bno(this.bno());
        return val;
    }

    public override int Kind
    {
        get
        {
            return 23;
        }
    }

    public override DataValue CopyFrom(DataValue arg_source_0)
    {
        this.bno(arg_source_0.bno());
        switch (arg_source_0.Kind)
        {
            case 5:
                {
                    // The boxed value must be an array or null; anything else throws
                    // InvalidCastException.
                    this.SetArray((Array)((ValueBox2)arg_source_0).GetValue());
                    break;
                }
            case 23:
                {
                    this.SetArray(((ArrayVariant)arg_source_0).GetArray());
                    break;
                }
            default:
                {
                    throw new ArgumentOutOfRangeException();
                }
        }

        return this;
    }
}
