/*
 * Abstract byte stream base whose Close and Dispose both run ReleaseResources and suppress
 * finalization, with ReadByte and WriteByte built on a one-byte buffer.
 */
using System;

internal abstract partial class ByteStreamBase : IDisposable
{
	public abstract bool CanRead();
	public abstract void SetLength(long length);
	public abstract long Seek(long offset, int origin);
	public abstract void SetPosition(long position);

	public virtual void Close()
	{
		this.ReleaseResources(true);
		System.GC.SuppressFinalize(this);
	}

	public void Dispose()
	{
		this.Close();
	}

	protected virtual void ReleaseResources(bool disposing)
	{
		//Empty

	}

	public virtual int ReadByte()
	{
		byte[] oneByte = new byte[1];
		// A read of zero bytes means end of stream and returns -1; otherwise the byte comes back
		// as 0 to 255.
		if(this.Read(oneByte, 0, 1) == 0)
		{
			return -1;
		}
		else
		{
			return oneByte[0];
		}
	}

	public virtual void WriteByte(byte ch)
	{
		byte[] oneByte = new byte[1];
		oneByte[0] = ch;
		this.Write(oneByte, 0, 1);
	}

}
