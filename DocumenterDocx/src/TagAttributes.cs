using System.Collections.Specialized;
using System.Text.RegularExpressions;

internal sealed class TagAttributes
{
    private StringDictionary attributes;

    /// <summary>
    /// Null or empty text leaves the set empty. isStyle chooses between the inline style syntax and
    /// tag attribute syntax.
    /// </summary>
    internal TagAttributes(string text, bool isStyle)
    {
        attributes = new StringDictionary();
        if (!string.IsNullOrEmpty(text))
        {
            if (isStyle)
            {
                ParseStyleAttributes(text, attributes);
                return;
            }
            ParseTagAttributes(text, attributes);
        }
    }

    private static Regex attributePattern = new Regex(StringResolver.ResolveString(2095575773), RegexOptions.Compiled | RegexOptions.IgnorePatternWhitespace);
    private static Regex stylePattern = new Regex(StringResolver.ResolveString(2095576008), RegexOptions.Compiled);

    private static void ParseTagAttributes(string text, StringDictionary target)
    {
        // Skips the tag name up to the first whitespace. If '>' or '/' comes first, the tag has no
        // attributes and the set stays empty.
        int start = 0;
        for (; start < text.Length; start++)
        {
            if (char.IsWhiteSpace(text[start]))
            {
                start++;
                break;
            }
            if (text[start] == '>' || text[start] == '/')
            {
                return;
            }
        }
        // If no whitespace was found, start equals text.Length and matching yields nothing.
        MatchCollection matches = attributePattern.Matches(text, start);
        foreach (Match match in matches)
        {
            // StringDictionary keys are case-insensitive, so a repeated name keeps the last value.
            target[match.Groups[StringResolver.ResolveString(2095576035)].Value] = match.Groups[StringResolver.ResolveString(2095575965)].Value;
        }
    }

    private static void ParseStyleAttributes(string text, StringDictionary target)
    {
        MatchCollection matches = stylePattern.Matches(text);
        foreach (Match match in matches)
        {
            target[match.Groups[StringResolver.ResolveString(2095575959)].Value] = match.Groups[StringResolver.ResolveString(2095575965)].Value;
        }
    }

    public int GetAttributeCount()
    {
        return attributes.Count;
    }

    public string GetAttribute(string name)
    {
        // Returns null when the name is absent.
        return attributes[name];
    }
}
