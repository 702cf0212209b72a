/*
 * Represents one slot of an existing Array as a value. Reading or writing Value goes straight
 * through to that array at the stored index, so the slot and every other holder of the same array
 * see each change. Duplicate and CopyFrom pass the array reference on rather than copying
 * elements. Equality means the same array object and the same index.
 */
using System;
using System.Data;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

internal sealed class ArrayElement : EquatableNode
{
    private Array array;

    private long index;

    public Array GetArray()
    {
        Array result = this.array;
        return result;
    }

    public void SetArray(Array arg_value_0)
    {
        this.array = arg_value_0;
    }

    public long GetIndex()
    {
        long result = this.index;
        return result;
    }

    public void SetIndex(long arg_value_0)
    {
        this.index = arg_value_0;
    }

    public override object Value
    {
        get
        {
            // Array.GetValue with a long index works only on one-dimensional arrays; a
            // multidimensional array throws here.
            object result = this.array.GetValue(this.index);
            return result;
        }
        set
        {
            this.array.SetValue(value, this.index);
        }
    }

    public override int Kind
    {
        get
        {
            return 3;
        }
    }

    public override DataValue CopyFrom(DataValue arg_source_0)
    {
        // The source's bno value is taken before the kind check, so a rejected source still leaves
        // it changed.
        this.bno(arg_source_0.bno());
        switch (arg_source_0.Kind)
        {
            case 3:
                {
                    ArrayElement val = (ArrayElement)arg_source_0;
                    this.SetArray(val.GetArray());
                    this.SetIndex(val.GetIndex());
                    this.bjr(val.bjr());
                    break;
                }
            default:
                {
                    throw new ArgumentOutOfRangeException();
                }
        }

        return this;
    }

    public override DataValue Duplicate()
    {
        ArrayElement val = new ArrayElement();
        val.SetArray(this.array);
        val.SetIndex(this.index);
        val.bjr(this.bjr());
        val.bno(this.bno());
        return val;
    }

    public override bool IsEqualTo(EquatableNode arg_obj_0)
    {
        ArrayElement obj = (ArrayElement)arg_obj_0;
        return this.GetIndex() == obj.GetIndex() && (object)this.GetArray() == (object)obj.GetArray();
    }
}
