using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

internal sealed class MarkupLineReader
{
    private static Regex tagPattern;
    private List<string> lines;
    private string current;
    private string tagName;
    private TagAttributes attributes;
    private int index;

    static MarkupLineReader()
    {
        tagPattern = new Regex(StringResolver.ResolveString(2095568055), RegexOptions.Compiled);
    }

    private Stack<int> positions = new Stack<int>();

    public MarkupLineReader(string markup)
    {
        // The order matters: later patterns run on text already rewritten by the earlier ones.
        markup = Regex.Replace(markup, StringResolver.ResolveString(2095567952), StringResolver.ResolveString(2095567937));
        markup = Regex.Replace(markup, StringResolver.ResolveString(2095567985), string.Empty, RegexOptions.IgnoreCase | RegexOptions.Singleline);
        markup = Regex.Replace(markup, StringResolver.ResolveString(2095568278), StringResolver.ResolveString(2095568293), RegexOptions.Multiline);
        markup = Regex.Replace(markup, StringResolver.ResolveString(2095568220), string.Empty, RegexOptions.Multiline);
        // The split result keeps empty entries. ReadLineMatching skips those, so empty lines never
        // reach callers.
        string[] parts = Regex.Split(markup, StringResolver.ResolveString(2095568201), RegexOptions.Singleline);
        lines = new List<string>(parts);
    }

    /// <summary>
    /// Advances to the next non-empty line. With a tag, it returns false on a case-insensitive
    /// match, so callers can loop until that closing line. Cached name and attributes are reset for
    /// each line.
    /// </summary>
    public bool ReadLineMatching(string tag)
    {
        current = tagName = null;
        attributes = null;
        bool hasLine;
        do
        {
            hasLine = index < lines.Count;
            // index moves even past the end, so repeated calls after the end keep returning false.
            index++;
            if (!hasLine)
            {
                break;
            }
            current = lines[index - 1].Trim('\n', '\r');
        }
        while (current.Length == 0);

        if (hasLine && tag != null)
        {
            return !current.Equals(tag, StringComparison.CurrentCultureIgnoreCase);
        }
        return hasLine;
    }

    public bool ReadLine()
    {
        return ReadLineMatching(null);
    }

    public TagAttributes GetAttributes()
    {
        if (attributes == null)
        {
            attributes = new TagAttributes(current, false);
        }
        return attributes;
    }

    /// <summary>
    /// Needs a successful read first. current is never empty then, but is null after the end.
    /// </summary>
    public bool IsTagLine()
    {
        return current[0] == '<';
    }

    public string GetTagName()
    {
        if (tagName == null)
        {
            Match match = tagPattern.Match(current);
            // The result is cached per line. A non-tag line is re-matched on each call and yields
            // an empty string.
            tagName = match.Success ? match.Groups[1].Value + StringResolver.ResolveString(2095575345) : null;
        }
        if (tagName != null)
        {
            return tagName.ToLower();
        }
        return string.Empty;
    }

    public string GetCurrentLine()
    {
        return current;
    }

    /// <summary>
    /// Only the index is saved. Popping rewinds reading, but the current line stays until the next
    /// read.
    /// </summary>
    public void PushPosition()
    {
        positions.Push(index);
    }

    public void PopPosition()
    {
        index = positions.Pop();
    }
}
