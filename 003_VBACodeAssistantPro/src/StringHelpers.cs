/// <summary>
/// Thin wrappers over the Visual Basic Strings functions. Middle and Substring take a 1-based
/// start, so Middle("abcdef", 2, 3) returns "bcd" and Substring("abcdef", 4) returns "def".
/// </summary>
internal static class StringHelpers
{
    internal static string Left(string text, int length)
    {
        return Microsoft.VisualBasic.Strings.Left(text, length);
    }

    internal static string Right(string text, int length)
    {
        return Microsoft.VisualBasic.Strings.Right(text, length);
    }

    internal static string Middle(string text, int start, int length)
    {
        return Microsoft.VisualBasic.Strings.Mid(text, start, length);
    }

    internal static string Substring(string text, int start)
    {
        return Microsoft.VisualBasic.Strings.Mid(text, start);
    }
}
