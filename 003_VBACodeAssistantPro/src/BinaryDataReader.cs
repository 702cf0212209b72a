using System;
using System.IO;
using System.Text;

internal sealed class BinaryDataReader : IDisposable
{
    private ByteStreamBase baseStream;

    private byte[] byteBuffer;

    private Decoder decoder;

    private byte[] charBytes;

    private char[] singleChar;

    private char[] charBuffer;

    private int maxCharsSize;

    private bool is2BytesPerChar;

    private bool isBufferedSource;

    private byte[] scratchBuffer;

    private MemoryStream scratchStream;

    private BinaryReader scratchReader;

    private BinaryDataReader(ByteStreamBase input, Encoding encoding)
    {
        if (input == null)
        {
            throw new ArgumentNullException();
        }
        if (encoding == null)
        {
            throw new ArgumentNullException();
        }
        if (!input.IsReadable())
        {
            throw new ArgumentException();
        }
        baseStream = input;
        decoder = encoding.GetDecoder();
        maxCharsSize = encoding.GetMaxCharCount(128);
        int bufferSize = encoding.GetMaxByteCount(1);
        if (bufferSize < 16)
        {
            bufferSize = 16;
        }
        byteBuffer = new byte[bufferSize];
        charBuffer = null;
        charBytes = null;
        is2BytesPerChar = encoding is UnicodeEncoding;
        isBufferedSource = baseStream is BufferedByteSource;
    }

    public ByteStreamBase GetBaseStream()
    {
        return this.baseStream;
    }

    public void Close()
    {
        this.Dispose(true);
    }

    private void Dispose(bool disposing)
    {
        if (disposing)
        {
            ByteStreamBase stream = this.baseStream;
            this.baseStream = null;
            if (stream != null)
            {
                stream.Close();
            }
        }
        this.baseStream = null;
        this.byteBuffer = null;
        this.decoder = null;
        this.charBytes = null;
        this.singleChar = null;
        this.charBuffer = null;
    }

    void IDisposable.Dispose()
    {
        this.Dispose(true);
    }

    public int PeekByte()
    {
        this.EnsureOpen();
        if (!this.baseStream.CanRead())
        {
            return -1;
        }
        long position = this.baseStream.GetPosition();
        int result = this.ReadCharCode();
        this.baseStream.SetLength(position);
        return result;
    }

    public int ReadCharCode()
    {
        this.EnsureOpen();
        return this.InternalReadOneChar();
    }

    public bool ReadBoolean()
    {
        this.FillBuffer(1);
        return this.byteBuffer[0] != 0;
    }

    public byte ReadByte()
    {
        this.EnsureOpen();
        int value = this.baseStream.ReadByte();
        if (value == -1)
        {
            throw new Exception();
        }
        return (byte)value;
    }

    public sbyte ReadSByte()
    {
        this.FillBuffer(1);
        return (sbyte)this.byteBuffer[0];
    }

    public char ReadChar()
    {
        int value = this.ReadCharCode();
        if (value == -1)
        {
            throw new Exception();
        }
        return (char)value;
    }

    private static decimal DecimalFromParts(int low, int mid, int high, int flags)
    {
        bool negative = (flags & int.MinValue) != 0;
        byte scale = (byte)(flags >> 16);
        return new decimal(low, mid, high, negative, scale);
    }

    internal static decimal DecimalFromBytes(byte[] bytes)
    {
        int low = (int)bytes[0] | (int)bytes[1] << 8 | (int)bytes[2] << 16 | (int)bytes[3] << 24;
        int mid = (int)bytes[4] | (int)bytes[5] << 8 | (int)bytes[6] << 16 | (int)bytes[7] << 24;
        int high = (int)bytes[8] | (int)bytes[9] << 8 | (int)bytes[10] << 16 | (int)bytes[11] << 24;
        int flags = (int)bytes[12] | (int)bytes[13] << 8 | (int)bytes[14] << 16 | (int)bytes[15] << 24;
        return BinaryDataReader.DecimalFromParts(low, mid, high, flags);
    }

    public string ReadString()
    {
        this.EnsureOpen();
        int length = this.Read7BitEncodedInt();
        if (length < 0)
        {
            throw new IOException();
        }
        if (length == 0)
        {
            return string.Empty;
        }
        if (this.charBytes == null)
        {
            this.charBytes = new byte[128];
        }
        if (this.charBuffer == null)
        {
            this.charBuffer = new char[this.maxCharsSize];
        }
        StringBuilder stringBuilder = null;
        int position = 0;
        do
        {
            int readLength = (length - position > 128) ? 128 : (length - position);
            int bytesRead = this.baseStream.Read(this.charBytes, 0, readLength);
            if (bytesRead == 0)
            {
                throw new Exception();
            }
            int chars = this.decoder.GetChars(this.charBytes, 0, bytesRead, this.charBuffer, 0);
            if (position == 0 && bytesRead == length)
            {
                return new string(this.charBuffer, 0, chars);
            }
            if (stringBuilder == null)
            {
                stringBuilder = new StringBuilder(length);
            }
            stringBuilder.Append(this.charBuffer, 0, chars);
            position += bytesRead;
        }
        while (position < length);
        return stringBuilder.ToString();
    }

    public int ReadCharsInto(char[] buffer, int index, int count)
    {
        if (buffer == null)
        {
            throw new ArgumentNullException(StringTable.GetString(523254624), StringTable.GetString(523254427));
        }
        if (index < 0)
        {
            throw new ArgumentOutOfRangeException();
        }
        if (count < 0)
        {
            throw new ArgumentOutOfRangeException();
        }
        if (buffer.Length - index < count)
        {
            throw new ArgumentException();
        }
        this.EnsureOpen();
        return this.InternalReadChars(buffer, index, count);
    }

    private int InternalReadChars(char[] buffer, int index, int count)
    {
        int charsRead = 0;
        int byteCount = 0;
        int charsRemaining = count;
        if (this.charBytes == null)
        {
            this.charBytes = new byte[128];
        }
        while (charsRemaining > 0)
        {
            byteCount = charsRemaining;
            if (this.is2BytesPerChar)
            {
                byteCount <<= 1;
            }
            if (byteCount > 128)
            {
                byteCount = 128;
            }
            if (this.isBufferedSource)
            {
                BufferedByteSource source = (BufferedByteSource)this.baseStream;
                int offset = source.GetOffset();
                byteCount = source.TakeBytes(byteCount);
                if (byteCount == 0)
                {
                    return count - charsRemaining;
                }
                charsRead = this.decoder.GetChars(source.GetBuffer(), offset, byteCount, buffer, index);
            }
            else
            {
                byteCount = this.baseStream.Read(this.charBytes, 0, byteCount);
                if (byteCount == 0)
                {
                    return count - charsRemaining;
                }
                charsRead = this.decoder.GetChars(this.charBytes, 0, byteCount, buffer, index);
            }
            charsRemaining -= charsRead;
            index += charsRead;
        }
        return count;
    }

    private int InternalReadOneChar()
    {
        int charsRead = 0;
        int byteCount = 0;
        long startPosition = 0L;
        if (this.baseStream.CanRead())
        {
            startPosition = this.baseStream.GetPosition();
        }
        if (this.charBytes == null)
        {
            this.charBytes = new byte[128];
        }
        if (this.singleChar == null)
        {
            this.singleChar = new char[1];
        }
        while (charsRead == 0)
        {
            byteCount = (this.is2BytesPerChar ? 2 : 1);
            int value = this.baseStream.ReadByte();
            this.charBytes[0] = (byte)value;
            if (value == -1)
            {
                byteCount = 0;
            }
            if (byteCount == 2)
            {
                value = this.baseStream.ReadByte();
                this.charBytes[1] = (byte)value;
                if (value == -1)
                {
                    byteCount = 1;
                }
            }
            if (byteCount == 0)
            {
                return -1;
            }
            try
            {
                charsRead = this.decoder.GetChars(this.charBytes, 0, byteCount, this.singleChar, 0);
            }
            catch
            {
                if (this.baseStream.CanRead())
                {
                    this.baseStream.Seek(startPosition - this.baseStream.GetPosition(), 1);
                }
                throw;
            }
        }
        return (int)this.singleChar[0];
    }

    public char[] ReadChars(int count)
    {
        this.EnsureOpen();
        if (count < 0)
        {
            throw new ArgumentOutOfRangeException();
        }
        char[] array = new char[count];
        int charsRead = this.InternalReadChars(array, 0, count);
        if (charsRead != count)
        {
            char[] copy = new char[charsRead];
            Buffer.BlockCopy(array, 0, copy, 0, 2 * charsRead);
            array = copy;
        }
        return array;
    }

    public int ReadBytesInto(byte[] buffer, int index, int count)
    {
        if (buffer == null)
        {
            throw new ArgumentNullException();
        }
        if (index < 0)
        {
            throw new ArgumentOutOfRangeException();
        }
        if (count < 0)
        {
            throw new ArgumentOutOfRangeException();
        }
        if (buffer.Length - index < count)
        {
            throw new ArgumentException();
        }
        this.EnsureOpen();
        return this.baseStream.Read(buffer, index, count);
    }

    private void EnsureOpen()
    {
        if (this.baseStream == null)
        {
            throw new Exception();
        }
    }

    public byte[] ReadBytes(int count)
    {
        if (count < 0)
        {
            throw new ArgumentOutOfRangeException();
        }
        this.EnsureOpen();
        byte[] array = new byte[count];
        int offset = 0;
        do
        {
            int bytesRead = this.baseStream.Read(array, offset, count);
            if (bytesRead == 0)
            {
                break;
            }
            offset += bytesRead;
            count -= bytesRead;
        }
        while (count > 0);
        if (offset != array.Length)
        {
            byte[] copy = new byte[offset];
            Buffer.BlockCopy(array, 0, copy, 0, offset);
            array = copy;
        }
        return array;
    }

    private void FillBuffer(int count)
    {
        this.EnsureOpen();
        int offset = 0;
        int bytesRead = 0;
        if (count == 1)
        {
            bytesRead = this.baseStream.ReadByte();
            if (bytesRead == -1)
            {
                throw new Exception();
            }
            this.byteBuffer[0] = (byte)bytesRead;
            return;
        }
        do
        {
            bytesRead = this.baseStream.Read(this.byteBuffer, offset, count - offset);
            if (bytesRead == 0)
            {
                throw new Exception();
            }
            offset += bytesRead;
        }
        while (offset < count);
    }

    internal int Read7BitEncodedInt()
    {
        int result = 0;
        int shift = 0;
        byte value;
        do
        {
            if (shift == 35)
            {
                throw new FormatException();
            }
            value = this.ReadByte();
            result |= ((int)value & 127) << shift;
            shift += 7;
        }
        while (((int)value & 128) != 0);
        return result;
    }

    public int ReadInt32()
    {
        if (this.isBufferedSource)
        {
            return ((BufferedByteSource)this.baseStream).ReadInt32();
        }
        this.FillBuffer(4);
        return (int)(this.byteBuffer[2] | this.byteBuffer[3] << 24 | this.byteBuffer[0] << 16 | this.byteBuffer[1] << 8);
    }

    public uint ReadUInt32()
    {
        this.FillBuffer(4);
        return (uint)(this.byteBuffer[2] | this.byteBuffer[0] << 8 | this.byteBuffer[1] << 16 | this.byteBuffer[3] << 24);
    }

    public long ReadInt64()
    {
        this.FillBuffer(8);
        byte[] array = this.byteBuffer;
        return (uint)(array[1] << 24 | (int)array[7] | (int)array[4] << 16 | (int)array[0] << 8) | (long)(array[6] << 8 | (int)array[3] | (int)array[5] << 16 | (int)array[2] << 24) << 32;
    }

    public ulong ReadUInt64()
    {
        this.FillBuffer(8);
        byte[] array = this.byteBuffer;
        return (ulong)((uint)(array[7] << 16 | (int)array[6] | (int)array[0] << 8 | array[5] << 24) | (long)(array[3] | (int)array[4] << 8 | (int)array[2] << 24 | array[1] << 16) << 32);
    }

    public short ReadInt16()
    {
        this.FillBuffer(2);
        byte[] array = this.byteBuffer;
        return (short)(array[1] << 8 | (int)array[0]);
    }

    public ushort ReadUInt16()
    {
        this.FillBuffer(2);
        byte[] array = this.byteBuffer;
        return (ushort)((int)array[0] | array[1] << 8);
    }

    private byte[] GetScratchBuffer()
    {
        byte[] array = this.scratchBuffer;
        if (array == null)
        {
            array = new byte[16];
            this.scratchBuffer = array;
        }
        return array;
    }

    public float ReadSingle2()
    {
        this.FillBuffer(4);
        byte[] array = this.byteBuffer;
        byte[] array2 = this.GetScratchBuffer();
        array2[0] = array[2];
        array2[1] = array[3];
        array2[3] = array[1];
        array2[2] = array[0];
        return this.GetReaderFor(array2).ReadSingle();
    }

    public double ReadDouble2()
    {
        this.FillBuffer(8);
        byte[] array = this.byteBuffer;
        byte[] array2 = this.GetScratchBuffer();
        array2[4] = array[0];
        array2[0] = array[3];
        array2[6] = array[1];
        array2[7] = array[2];
        array2[2] = array[4];
        array2[3] = array[6];
        array2[5] = array[7];
        array2[1] = array[5];
        return this.GetReaderFor(array2).ReadDouble();
    }

    public decimal ReadDecimal()
    {
        this.FillBuffer(16);
        byte[] array = this.byteBuffer;
        byte[] array2 = this.GetScratchBuffer();
        array2[14] = array[2];
        array2[10] = array[9];
        array2[0] = array[0];
        array2[4] = array[7];
        array2[12] = array[14];
        array2[15] = array[15];
        array2[3] = array[4];
        array2[7] = array[12];
        array2[6] = array[11];
        array2[2] = array[6];
        array2[13] = array[3];
        array2[5] = array[1];
        array2[11] = array[8];
        array2[1] = array[13];
        array2[9] = array[10];
        array2[8] = array[5];
        return BinaryDataReader.DecimalFromBytes(array2);
    }

    private BinaryReader GetReaderFor(byte[] bytes)
    {
        MemoryStream memoryStream = this.scratchStream;
        BinaryReader binaryReader = this.scratchReader;
        if (memoryStream == null)
        {
            memoryStream = new MemoryStream(8);
            this.scratchStream = memoryStream;
            this.scratchReader = (binaryReader = new BinaryReader(memoryStream));
        }
        else
        {
            binaryReader.BaseStream.Position = 0L;
        }
        memoryStream.Write(bytes, 0, bytes.Length);
        memoryStream.Position = 0L;
        return binaryReader;
    }
}
