/*
 * Wraps a reflected method as a value of kind 17. Value, Duplicate and CopyFrom all pass the same
 * MethodBase reference along, and CopyFrom accepts only another MethodHolder.
 */
using System;
using System.Reflection;

internal sealed class MethodHolder : DataValue
{
    private MethodBase method;

    public MethodBase GetMethod()
    {
        MethodBase result = this.method;
        return result;
    }

    public void SetMethod(MethodBase arg_value_0)
    {
        this.method = arg_value_0;
    }

    public IntPtr GetMethodPointer()
    {
        // Gets the method's native entry point from the runtime through its handle. If no method
        // has been set, this throws NullReferenceException.
        return this.GetMethod().MethodHandle.GetFunctionPointer();
    }

    public override object Value
    {
        get
        {
            MethodBase result = this.GetMethod();
            return result;
        }
        set
        {
            this.SetMethod((MethodBase)value);
        }
    }

    public override int Kind
    {
        get
        {
            return 17;
        }
    }

    public override DataValue CopyFrom(DataValue arg_source_0)
    {
        // The source's bno is copied before the kind check, so a rejected source still changes it.
        this.bno(arg_source_0.bno());
        switch (arg_source_0.Kind)
        {
            case 17:
                {
                    this.SetMethod(((MethodHolder)arg_source_0).GetMethod());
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
        MethodHolder val = new MethodHolder();
        val.SetMethod(this.method);
        val.bno(this.bno());
        return val;
    }
}
