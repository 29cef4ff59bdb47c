using System.Text.RegularExpressions;

namespace ChatRoom
{
    internal static class modTextMan
    {
        /// <summary>
        /// The text with each run of white space made one space.
        /// </summary>
        public static string OneSpace(string text)
        {
            return Regex.Replace(text, @"\s+", " ");
        }

        /// <summary>
        /// The text before the comment marker; a marker inside double quotes is text.
        /// </summary>
        public static string NoComment(string text, string marker)
        {
            int start = modStrTok.FindDelimiter(text, 0, marker, true, "\"", "\\");
            return start < 0 ? text : text.Substring(0, start);
        }
    }
}
