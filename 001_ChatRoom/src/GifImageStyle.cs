using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using FastColoredTextBoxNS;

namespace ChatRoom
{
    /// <summary>
    /// Draws, in place of its range's text, the image of each piece of that text that
    /// ImagesByText holds, scaled to the character cells the piece takes.
    /// </summary>
    public class GifImageStyle : Style
    {
        private readonly FastColoredTextBox _TextBox;

        public GifImageStyle(FastColoredTextBox textBox)
        {
            _TextBox = textBox;
            ImagesByText = new Dictionary<string, Image>();
        }

        public Dictionary<string, Image> ImagesByText { get; set; }

        public override void Draw(Graphics gr, Point position, Range range)
        {
            string text = range.Text;
            for (int i = 0; i < text.Length; )
            {
                // The longest text that starts here wins, so a flag is not taken for its halves.
                string piece = ImagesByText.Keys.Where(k => k.Length > 0 && string.CompareOrdinal(text, i, k, 0, k.Length) == 0).OrderByDescending(k => k.Length).FirstOrDefault();
                if (piece == null)
                {
                    i++;
                    continue;
                }
                gr.DrawImage(ImagesByText[piece], position.X + i * _TextBox.CharWidth, position.Y, piece.Length * _TextBox.CharWidth, _TextBox.CharHeight);
                i += piece.Length;
            }
        }
    }
}
