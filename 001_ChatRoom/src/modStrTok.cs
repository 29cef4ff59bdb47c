using System.Collections.Generic;

namespace ChatRoom
{
    /// <summary>
    /// Splits text into tokens at a delimiter, keeping quoted text and escaped characters whole.
    /// </summary>
    internal static class modStrTok
    {
        /// <summary>
        /// The token before the first delimiter, with the delimiter when includeDelimiter is set;
        /// the whole text when there is no delimiter. With respectQuotes a delimiter inside quotes
        /// does not count, and the escape character keeps the character after it from counting.
        /// </summary>
        public static string StrTok(string text, string delimiter, bool includeDelimiter, bool respectQuotes, string quote, string escape)
        {
            int end = FindDelimiter(text, 0, delimiter, respectQuotes, quote, escape);
            if (end < 0)
                return text;
            return text.Substring(0, includeDelimiter ? end + delimiter.Length : end);
        }

        /// <summary>
        /// All the tokens between delimiters, double quotes respected when respectQuotes is set.
        /// </summary>
        public static string[] BatchParse(string text, string delimiter, bool respectQuotes)
        {
            List<string> tokens = new List<string>();
            int start = 0, end;
            while ((end = FindDelimiter(text, start, delimiter, respectQuotes, "\"", "\\")) >= 0)
            {
                tokens.Add(text.Substring(start, end - start));
                start = end + delimiter.Length;
            }
            tokens.Add(text.Substring(start));
            return tokens.ToArray();
        }

        /// <summary>
        /// The index of the first delimiter from start on that is neither quoted nor escaped, or
        /// -1.
        /// </summary>
        internal static int FindDelimiter(string text, int start, string delimiter, bool respectQuotes, string quote, string escape)
        {
            bool quoted = false;
            for (int i = start; i < text.Length; i++)
            {
                if (string.CompareOrdinal(text, i, escape, 0, escape.Length) == 0)
                    i += escape.Length;
                else if (respectQuotes && string.CompareOrdinal(text, i, quote, 0, quote.Length) == 0)
                    quoted = !quoted;
                else if (!quoted && string.CompareOrdinal(text, i, delimiter, 0, delimiter.Length) == 0)
                    return i;
            }
            return -1;
        }
    }
}
