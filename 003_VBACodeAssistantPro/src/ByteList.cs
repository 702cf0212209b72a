/*
 * Stores bytes in a growable list, always in encoded form. Each byte passes through EncodeByte
 * with its index on the way in, and through DecodeByte with its index on the way out. SetAt can
 * write past the end, which grows the list.
 */
using System.Collections.Generic;

internal sealed partial class ByteList : ByteBuffer, System.IDisposable
{
    private System.Collections.Generic.List<byte> bytes = new System.Collections.Generic.List<byte>();

    public ByteList()
    {
    }

    public int Count
    {
        get { return bytes.Count; }
    }

    public void Clear()
    {
        bytes.Clear();
    }

    public ByteBuffer CreateNew()
    {
        return new ByteList();
    }

    public void Dispose()
    {
        Clear();
        bytes = null;
    }

    public void GetAt(int index, out byte value)
    {
        value = DecodeByte(bytes[index], index);
    }

    public void SetAt(int index, ref byte value)
    {
        int count = bytes.Count;
        while (true)
        {
            if (count > index)
            {
                bytes[index] = EncodeByte(value, index);
                return;
            }
            if (count == index)
            {
                bytes.Add(EncodeByte(value, count));
                return;
            }
            // Writing past the end pads each missing slot with an encoded zero. For example, with
            // Count 2 and index 4, an encoded zero is added at slots 2 and 3, and then the value
            // is appended at slot 4.
            bytes.Add(EncodeByte(0, count));
            count++;
        }
    }
}
