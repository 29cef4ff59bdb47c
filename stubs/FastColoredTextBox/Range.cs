// Stand-in for FastColoredTextBox's Place and Range (the control is not served by NuGet).
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace FastColoredTextBoxNS
{
    /// <summary>
    /// A position in the text: a character of a line.
    /// </summary>
    public struct Place : IComparable<Place>
    {
        public int iChar;
        public int iLine;

        public Place(int iChar, int iLine)
        {
            this.iChar = iChar;
            this.iLine = iLine;
        }

        public int CompareTo(Place other)
        {
            return iLine != other.iLine ? iLine.CompareTo(other.iLine) : iChar.CompareTo(other.iChar);
        }

        public static bool operator ==(Place a, Place b)
        {
            return a.iChar == b.iChar && a.iLine == b.iLine;
        }

        public static bool operator !=(Place a, Place b)
        {
            return !(a == b);
        }

        public override bool Equals(object obj)
        {
            return obj is Place && this == (Place)obj;
        }

        public override int GetHashCode()
        {
            return iLine << 16 ^ iChar;
        }
    }

    /// <summary>
    /// The text between two places of a text box. Setting Start moves End with it.
    /// </summary>
    public class Range
    {
        private readonly FastColoredTextBox _TextBox;
        private Place _Start;
        private Place _End;

        public Range(FastColoredTextBox tb, Place start, Place end)
        {
            _TextBox = tb;
            _Start = start;
            _End = end;
        }

        internal FastColoredTextBox TextBox
        {
            get { return _TextBox; }
        }

        public Place Start
        {
            get { return _Start; }
            set { _Start = _End = value; _TextBox.Invalidate(); }
        }

        public Place End
        {
            get { return _End; }
            set { _End = value; _TextBox.Invalidate(); }
        }

        internal int From
        {
            get { return Math.Min(_TextBox.PlaceToIndex(_Start), _TextBox.PlaceToIndex(_End)); }
        }

        internal int To
        {
            get { return Math.Max(_TextBox.PlaceToIndex(_Start), _TextBox.PlaceToIndex(_End)); }
        }

        public string Text
        {
            get { return _TextBox.Text.Substring(From, To - From); }
        }

        public void SetStyle(Style style)
        {
            _TextBox.ChangeStyles(From, To, _TextBox.StyleMask(style), true);
        }

        public void SetStyle(Style style, string regexPattern)
        {
            SetStyle(style, new Regex(regexPattern));
        }

        public void SetStyle(Style style, Regex regex)
        {
            foreach (Range range in GetRanges(regex))
                range.SetStyle(style);
        }

        public void ClearStyle(StyleIndex styleIndex)
        {
            _TextBox.ChangeStyles(From, To, (int)styleIndex, false);
        }

        public void ClearStyle(Style style)
        {
            _TextBox.ChangeStyles(From, To, _TextBox.StyleMask(style), false);
        }

        public IEnumerable<Range> GetRanges(Regex regex)
        {
            int from = From;
            foreach (Match match in regex.Matches(Text))
                yield return new Range(_TextBox, _TextBox.IndexToPlace(from + match.Index), _TextBox.IndexToPlace(from + match.Index + match.Length));
        }
    }

    public class TextChangedEventArgs : EventArgs
    {
        public TextChangedEventArgs(Range changedRange)
        {
            ChangedRange = changedRange;
        }

        /// <summary>
        /// The whole lines the change touched.
        /// </summary>
        public Range ChangedRange { get; private set; }
    }
}
