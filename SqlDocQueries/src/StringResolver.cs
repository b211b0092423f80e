using System.Globalization;

/// <summary>
/// The numbered look-up of hidden strings that QueryValidator calls. The table behind it is not
/// part of this program, so the look-up gives the number itself as text.
/// </summary>
internal static class StringResolver
{
    public static string ResolveString(int id)
    {
        return id.ToString(CultureInfo.InvariantCulture);
    }
}
