namespace ObjectSelectorComponent
{
    using System.Globalization;

    /// <summary>
    /// The numbered look-up of hidden strings that the tree's designer code calls. The table
    /// behind it is not part of this program, so the look-up gives the number itself as text.
    /// </summary>
    internal static class ResourceStrings
    {
        public static string cz(int id)
        {
            return id.ToString(CultureInfo.InvariantCulture);
        }
    }
}
