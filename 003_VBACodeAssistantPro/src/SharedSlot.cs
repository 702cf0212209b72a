/*
 * Moves values through two static int slots: each Transfer overload reads readSlot into its
 * argument and writes that value back to writeSlot, using volatile reads and writes. Two Array
 * helpers clear elements by delegating to Array.Clear.
 */
using System;
using System.Threading;

internal static class SharedSlot
{
	public static void Transfer(ref byte b)
	{
		// Casting to byte keeps only the low 8 bits of readSlot. The truncated value, not the
		// original, is what gets written to writeSlot.
		b = (byte)Volatile.Read(ref readSlot);
		Volatile.Write(ref writeSlot, b);
	}

	public static void Transfer(ref int b)
	{
		b = Volatile.Read(ref readSlot);
		Volatile.Write(ref writeSlot, b);
	}

	public static void Transfer(ref long b)
	{
		b = Volatile.Read(ref readSlot);
		// b was just read from an int slot, so the cast back to int loses nothing here.
		Volatile.Write(ref writeSlot, (int)b);
	}

	public static void Transfer(ref char b)
	{
		// The char cast keeps the low 16 bits, and that truncated value is what goes to writeSlot.
		b = (char)Volatile.Read(ref readSlot);
		Volatile.Write(ref writeSlot, b);
	}

	public static void ClearRange(Array b, int e, int m)
	{
		Array.Clear(b, e, m);
	}

	public static void ClearAll(Array b)
	{
		// Starts at index 0 and clears GetLength(0) elements. For a one-dimensional array that is
		// the whole array. A null array throws before Array.Clear is reached.
		ClearRange(b, 0, b.GetLength(0));
	}

	private static int readSlot;

	private static int writeSlot;
}
