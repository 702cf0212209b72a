using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;

// The types the hidden payload's runtime names and no file defines: only what the build asks for.
// Nothing here reads, decodes or runs the payload.

/// <summary>
/// A value cell. Each spelling of one member reaches the same member: Value, BoxedValue, Element
/// and GetObjectValue/SetObjectValue call round to whichever one a cell overrides; Clone and
/// Duplicate likewise; bno(), Flags and Tag share one declared-type slot.
/// </summary>
internal abstract class DataValue
{
    private Type declaredType;

    public abstract int Kind { get; }

    public abstract DataValue CopyFrom(DataValue source);

    public virtual DataValue Clone() => Duplicate();

    public virtual DataValue Duplicate() => Clone();

    public virtual object Value
    {
        get => BoxedValue;
        set => BoxedValue = value;
    }

    public virtual object BoxedValue
    {
        get => Element;
        set => Element = value;
    }

    public virtual object Element
    {
        get => GetObjectValue();
        set => SetObjectValue(value);
    }

    public virtual object GetObjectValue() => Value;

    public virtual void SetObjectValue(object value) => Value = value;

    public Type bno() => declaredType;

    public void bno(Type type) => declaredType = type;

    public Type Flags
    {
        get => declaredType;
        set => declaredType = value;
    }

    public Type Tag
    {
        get => declaredType;
        set => declaredType = value;
    }
}

/// <summary>A cell whose value is reached through another object (a field, a reference).</summary>
internal abstract class ReadOnlyValue : DataValue
{
}

/// <summary>A cell that can be compared with another of its family, with an owner slot.</summary>
internal abstract class EquatableNode : DataValue
{
    public abstract bool IsEqualTo(EquatableNode other);

    public object Owner { get; set; }

    public object bjr() => Owner;

    public void bjr(object owner) => Owner = owner;
}

/// <summary>A cell holding one value of type T under the given kind.</summary>
internal abstract class TypedCell<T> : DataValue
{
    private readonly int kind;
    protected T content;

    protected TypedCell(int kind) { this.kind = kind; }

    public override int Kind => kind;

    public T GetValue() => content;

    public override object Value
    {
        get => content;
        set => content = value is T t ? t : (T)Convert.ChangeType(value, typeof(T));
    }

    public override DataValue CopyFrom(DataValue source)
    {
        Tag = source.Tag;
        if (source.Kind != kind) throw new ArgumentOutOfRangeException();
        content = ((TypedCell<T>)source).content;
        return this;
    }

    public override DataValue Clone() => (DataValue)MemberwiseClone();
}

internal sealed class DoubleValue2 : TypedCell<uint> { public DoubleValue2() : base(2) { } }
internal sealed class ByteDataValue : TypedCell<byte> { public ByteDataValue() : base(10) { } public byte ReadByte() => content; }
internal sealed class UInt64DataValue : TypedCell<ulong> { public UInt64DataValue() : base(11) { } public ulong ReadUInt64() => content; }
internal sealed class CharValue : TypedCell<double> { public CharValue() : base(12) { } }
internal sealed class IntPtrValue : TypedCell<IntPtr> { public IntPtrValue() : base(15) { } }
internal sealed class DecimalCell : TypedCell<ushort> { public DecimalCell() : base(20) { } }
internal sealed class ExtendedCell : TypedCell<float> { public ExtendedCell() : base(21) { } }
internal sealed class r : TypedCell<string> { public r() : base(6) { } }

internal sealed class DoubleValue : TypedCell<Enum>
{
    public DoubleValue(Enum value) : base(22) { content = value; }
}

internal sealed class ObjectValue : TypedCell<object>
{
    public ObjectValue(object value) : base(9) { content = value; }
}

/// <summary>The other spellings the payload's files use for the cells' getters.</summary>
internal static class DataValueSpellings
{
    public static uint bjl(this DoubleValue2 cell) => cell.GetValue();
    public static ushort ank(this DecimalCell cell) => cell.GetValue();
    public static float bjj(this ExtendedCell cell) => cell.GetValue();
    public static double ani(this CharValue cell) => cell.GetValue();
    public static Enum bab(this DoubleValue cell) => cell.GetValue();
    public static IntPtr Value(this IntPtrValue cell) => cell.GetValue();
    public static long LongValue(this LongValueNode cell) => cell.LongValue;
}

/// <summary>One entry of the payload's token table.</summary>
internal sealed class FieldValue
{
    public FieldValue(int code, int operandKind)
    {
        Code = code;
        OperandKind = operandKind;
    }

    public int Code { get; }
    public int OperandKind { get; }
}

internal sealed partial class ReflectedFieldsHost
{
    private sealed partial class SortCache
    {
        public int Compare(FieldValue a, FieldValue b) => a.Code.CompareTo(b.Code);
    }
}

/// <summary>The enumerator Enumerate() hands out: the host's token fields, read anew each time.</summary>
internal sealed class FieldValueEnumerator : IEnumerable<FieldValue>
{
    public FieldValueEnumerator(int state) { }

    public ReflectedFieldsHost Host { get; set; }

    public IEnumerator<FieldValue> GetEnumerator() => Host.GetFieldValues().GetEnumerator();

    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}

/// <summary>A type modifier: bke 0 by-ref, 1 array, 2 pointer; bkf the array rank.</summary>
internal struct gx
{
    public int bke;
    public int bkf;
}

internal static class EmptyArray<T>
{
    public static readonly T[] Value = new T[0];
}

internal interface ByteBuffer
{
    int Count { get; }
    void Clear();
    ByteBuffer CreateNew();
    void GetAt(int index, out byte value);
    void SetAt(int index, ref byte value);
}

internal sealed partial class ByteList
{
    // Each byte is stored mixed with its own position.
    private static byte EncodeByte(byte value, int index) => (byte)(value ^ (byte)index);

    private static byte DecodeByte(byte value, int index) => (byte)(value ^ (byte)index);
}

internal abstract partial class ByteStreamBase
{
    public abstract int Read(byte[] buffer, int offset, int count);
    public abstract void Write(byte[] buffer, int offset, int count);
    public abstract long GetPosition();
    public abstract bool IsReadable();
}

/// <summary>A payload stream over a byte array it can hand out directly.</summary>
internal sealed class BufferedByteSource : ByteStreamBase
{
    private readonly MemoryStream stream;

    public BufferedByteSource(byte[] bytes) { stream = new MemoryStream(bytes, 0, bytes.Length, false, true); }

    public override bool CanRead() => stream.CanSeek;
    public override bool IsReadable() => stream.CanRead;
    public override void SetLength(long length) => stream.SetLength(length);
    public override long Seek(long offset, int origin) => stream.Seek(offset, (SeekOrigin)origin);
    public override void SetPosition(long position) => stream.Position = position;
    public override long GetPosition() => stream.Position;
    public override int Read(byte[] buffer, int offset, int count) => stream.Read(buffer, offset, count);
    public override void Write(byte[] buffer, int offset, int count) => stream.Write(buffer, offset, count);
    public int GetOffset() => (int)stream.Position;
    public byte[] GetBuffer() => stream.GetBuffer();

    public int TakeBytes(int count)
    {
        int taken = (int)Math.Min(count, stream.Length - stream.Position);
        stream.Position += taken;
        return taken;
    }

    public int ReadInt32()
    {
        var bytes = new byte[4];
        Read(bytes, 0, 4);
        return BitConverter.ToInt32(bytes, 0);
    }
}

/// <summary>A metadata node of the payload; nodes link to nodes.</summary>
internal abstract class TreeNode2
{
}

internal abstract class TreeNodeBase : TreeNode2
{
    public virtual byte GetKind() => NodeKind();

    public virtual byte NodeKind() => GetKind();
}

/// <summary>
/// The hidden strings: each id gives an opaque token of letters, never the text behind it.
/// </summary>
internal static class StringTable
{
    public static string bir(int id)
    {
        var token = new char[8];
        uint n = (uint)id;
        for (int i = 0; i < token.Length; i++, n /= 26) token[i] = (char)('a' + n % 26);
        return new string(token);
    }

    public static string GetString(int id) => bir(id);
}

/// <summary>
/// The hidden payload runner: it runs nothing. The void forms return, the value forms give the
/// default of what the caller expects, so every licence gate reads as unlicensed.
/// </summary>
internal sealed class AssemblyMarker
{
    public void crc(Stream stream, string key, object[] args) { }

    public PayloadResult aqp(Stream stream, string key, object[] args) => new PayloadResult();

    public void Open(Stream stream, string key, object[] args) { }

    public void Execute(Stream stream, string key, object[] args) { }
}

internal sealed class StreamEncryptor
{
    public void Run(Stream stream, string key, object[] args) { }

    public PayloadResult Evaluate(Stream stream, string key, object[] args) => new PayloadResult();
}

/// <summary>What an unrun payload call gives: the default of the type the caller casts it to.</summary>
internal sealed class PayloadResult
{
    public static explicit operator bool(PayloadResult r) => default;
    public static explicit operator int(PayloadResult r) => default;
    public static explicit operator string(PayloadResult r) => default;
    public static explicit operator DateTime(PayloadResult r) => default;
    public static explicit operator ShortcutHandler.Edition(PayloadResult r) => default;
    public static explicit operator List<VBACodeAssistantPro.ExcelHelper.InputItem>(PayloadResult r) => default;
    public static explicit operator VBACodeAssistantPro.TreeNodeInfo(PayloadResult r) => default;
    public static explicit operator Dictionary<string, VBACodeAssistantPro.TreeNodeInfo>(PayloadResult r) => default;
}

internal static class AppResources
{
    public static AssemblyMarker GetEditor() => new AssemblyMarker();

    public static Stream GetResourceStream() => Stream.Null;
}

internal static class CryptoProvider
{
    public static StreamEncryptor GetEditor() => new StreamEncryptor();

    public static Stream GetResourceStream() => Stream.Null;
}
