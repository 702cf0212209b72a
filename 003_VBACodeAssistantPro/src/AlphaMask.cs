/// <summary>
/// Keeps the top 8 bits of argIndex: 0x12345678 gives 0x12000000.
/// </summary>
internal static class AlphaMask
{
	public static int GetHighByte(int argIndex)
	{
		return argIndex & -16777216;
	}
}
