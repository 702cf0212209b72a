/// <summary>
/// Binds an arbitrary object to a reflection FieldInfo as a DataValue with Kind 1. CopyFrom accepts
/// only another binding of the same kind. Both CopyFrom and Clone copy references, so the copies
/// share the same Value object and FieldInfo.
/// </summary>
internal sealed class FieldValueBinding : ReadOnlyValue
{
    private object value;
    private System.Reflection.FieldInfo field;

    public object Value
    {
        get { return value; }
        set { this.value = value; }
    }

    public System.Reflection.FieldInfo Field
    {
        get { return field; }
        set { field = value; }
    }

    public override int Kind
    {
        get { return 1; }
    }

    public override DataValue CopyFrom(DataValue source)
    {
        Tag = source.Tag;
        int kind = source.Kind;
        // Any other kind throws, but only after Tag has already been overwritten.
        if (kind == 1)
        {
            Value = ((FieldValueBinding)source).Value;
            Field = ((FieldValueBinding)source).Field;
        }
        else
        {
            throw new System.ArgumentOutOfRangeException();
        }
        return this;
    }

    public override DataValue Clone()
    {
        FieldValueBinding copy = new FieldValueBinding();
        copy.Value = value;
        copy.Field = field;
        copy.Tag = Tag;
        return copy;
    }
}
