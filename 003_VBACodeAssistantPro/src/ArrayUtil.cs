/// <summary>
/// Reports whether two int arrays hold equal elements in the same order; the same reference,
/// including both null, counts as equal.
/// </summary>
internal static class ArrayUtil
{
	public static bool ArraysEqual(int[] first, int[] second)
	{
		if (first == second)
		{
			return true;
		}
		if (first == null || second == null)
		{
			return false;
		}
		if (first.Length != second.Length)
		{
			return false;
		}
		for (int i = 0; i < first.Length; i++)
		{
			if (first[i] != second[i])
			{
				return false;
			}
		}
		return true;
	}
}
