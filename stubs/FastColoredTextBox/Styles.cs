// Stand-in for FastColoredTextBox's styles (the control is not served by NuGet).
using System.Drawing;

namespace FastColoredTextBoxNS
{
    /// <summary>
    /// Draws a run of characters that carry this style.
    /// </summary>
    public abstract class Style
    {
        public abstract void Draw(Graphics gr, Point position, Range range);
    }

    /// <summary>
    /// Text in a font style, fore colour and optional background; a null fore brush takes the
    /// text box's ForeColor.
    /// </summary>
    public class TextStyle : Style
    {
        private readonly Brush _ForeBrush;
        private readonly Brush _BackgroundBrush;
        private readonly FontStyle _FontStyle;

        public TextStyle(Brush foreBrush, Brush backgroundBrush, FontStyle fontStyle)
        {
            _ForeBrush = foreBrush;
            _BackgroundBrush = backgroundBrush;
            _FontStyle = fontStyle;
        }

        public override void Draw(Graphics gr, Point position, Range range)
        {
            FastColoredTextBox tb = range.TextBox;
            string text = range.Text;
            if (_BackgroundBrush != null)
                gr.FillRectangle(_BackgroundBrush, position.X, position.Y, text.Length * tb.CharWidth, tb.CharHeight);
            using (Font font = new Font(tb.Font, _FontStyle))
            using (Brush fore = new SolidBrush(tb.ForeColor))
            {
                for (int i = 0; i < text.Length; i++)
                    gr.DrawString(text[i].ToString(), font, _ForeBrush ?? fore, position.X + i * tb.CharWidth, position.Y, StringFormat.GenericTypographic);
            }
        }
    }

    /// <summary>
    /// Style masks: All clears every style of a range.
    /// </summary>
    public enum StyleIndex
    {
        All = -1
    }
}
