/*
 * Decodes Ascii85 text into bytes. Each group of five characters from '!' to 'u' is read as a
 * base-85 number and written by WriteBytes as four big-endian bytes, and 'z' stands for four zero
 * bytes. A final partial group is padded out and then trimmed to its real length. Any other
 * character, including whitespace, throws.
 */
using System;
using System.IO;

internal static class Ascii85Decoder
{
    /// <summary>
    /// Place values 85^4 down to 85^0, indexed by the digit's position within its group.
    /// </summary>
    private static readonly uint[] powers = new uint[5] { 52200625u, 614125u, 7225u, 85u, 1u };

    public static byte[] Decode(string encoded)
    {
        int count = 0;
        uint value = 0u;
        if (encoded == null)
        {
            throw new Exception();
        }
        using MemoryStream memoryStream = new MemoryStream(checked(encoded.Length * 4 / 5));
        int last = encoded.Length - 1;
        for (int i = 0; i <= last; i++)
        {
            char c = encoded[i];
            switch (c)
            {
                case 'z':
                    if (count != 0)
                    {
                        throw new Exception();
                    }
                    WriteBytes(memoryStream, value, 0);
                    break;
                default:
                    if (c < '!' || c > 'u')
                    {
                        throw new Exception();
                    }
                    // Adds digit (c - 33) times its place value; checked throws OverflowException
                    // for a group worth more than uint.MaxValue.
                    value = checked((uint)((long)value + unchecked((long)powers[count]) * (c - 33)));
                    count++;
                    if (count == 5)
                    {
                        WriteBytes(memoryStream, value, 0);
                        count = 0;
                        value = 0u;
                    }
                    break;
            }
        }
        // A single leftover character cannot encode a byte, so it is rejected.
        if (count == 1)
        {
            throw new Exception();
        }
        if (count > 1)
        {
            // Missing digits count as 'u' (84). For example, with count 2 three pads are added,
            // and padding 3 makes WriteBytes keep only the top byte.
            for (int i = count; i <= 4; i = checked(i + 1))
            {
                value = checked(value + 84 * powers[i]);
            }
            WriteBytes(memoryStream, value, checked(5 - count));
        }
        return memoryStream.ToArray();
    }

    private static void WriteBytes(Stream stream, uint value, int padding)
    {
        stream.WriteByte((byte)(value >> 24));
        if (padding == 3)
        {
            return;
        }
        stream.WriteByte((byte)((value >> 16) & 0xFFu));
        if (padding != 2)
        {
            stream.WriteByte((byte)((value >> 8) & 0xFFu));
            if (padding != 1)
            {
                stream.WriteByte((byte)(value & 0xFFu));
            }
        }
    }
}
