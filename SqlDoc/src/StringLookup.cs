using System.Globalization;

/// <summary>
/// The numbered look-up of hidden strings that the exception classes call. The table behind it is
/// not part of this program, so the look-up gives the number itself as text.
/// </summary>
internal static class StringLookup
{
    internal static string ix(int id)
    {
        return id.ToString(CultureInfo.InvariantCulture);
    }
}
