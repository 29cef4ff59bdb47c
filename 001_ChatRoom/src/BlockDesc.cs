using System;
using FastColoredTextBoxNS;

namespace ChatRoom
{
    /// <summary>
    /// A link or tooltip block of a text box, from Start up to End.
    /// </summary>
    public class BlockDesc : IComparable<BlockDesc>
    {
        public Place Start;
        public Place End;
        public string URL;
        public string ToolTip;
        public bool IsBold;

        /// <summary>
        /// A block comes before one that starts at or after its end and after one that ends
        /// before its start; overlapping blocks are equal, so a one-place probe finds the block
        /// holding that place.
        /// </summary>
        public int CompareTo(BlockDesc other)
        {
            if (End.CompareTo(other.Start) <= 0)
                return -1;
            if (Start.CompareTo(other.End) > 0)
                return 1;
            return 0;
        }
    }
}
