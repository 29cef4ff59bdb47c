/*
 * Cuts a sprite sheet into equal icon cells and returns one cell as a new image, chosen by grid
 * position, by linear index or by pixel position. It can also turn a cell index into UTF-8 text.
 * Load must run first: it keeps the sheet in a PictureBox with no parent and derives the row and
 * column counts that Item, Tab and the pixel mapping read. Direction decides the order in which a
 * linear index walks the grid.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace ChatRoom {
    public class IconSprite {
        public enum enumDirection : int {
            DownFirst = 0,
            RightFirst = 1,
        }

        private PictureBox _pb;
        private Size _iconsize;
        private int _Rows;
        private int _Cols;
        private enumDirection _Direction;

        public IconSprite()
        {
            Direction = enumDirection.DownFirst;
        }

        public enumDirection Direction {
            get {
                return _Direction;
            }
            set {
                _Direction = value;
            }
        }

        public void Load(string Filename, Size IconSize)
        {
            _pb = new PictureBox();
            _pb.Load(Filename);
            _pb.SizeMode = PictureBoxSizeMode.AutoSize;
            // Mono's PictureBox takes its image's size only in its parent's layout, and this one
            // has no parent.
            _pb.Size = _pb.Image.Size;
            _iconsize = IconSize;
            // Rounding sets the counts: a 320 by 200 sheet of 32 by 32 icons gives 10 columns and
            // round(6.25) = 6 rows.
            _Rows = checked((int) Math.Round((double) _pb.Height / (double) _iconsize.Height));
            _Cols = checked((int) Math.Round((double) _pb.Width / (double) _iconsize.Width));
        }

        public void Load(Image img, Size IconSize)
        {
            _pb = new PictureBox();
            _pb.Image = img;
            _pb.SizeMode = PictureBoxSizeMode.AutoSize;
            _pb.Size = _pb.Image.Size;
            _iconsize = IconSize;
            _Rows = checked((int) Math.Round((double) _pb.Height / (double) _iconsize.Height));
            _Cols = checked((int) Math.Round((double) _pb.Width / (double) _iconsize.Width));
        }

        /// <summary>
        /// DownFirst walks each column top to bottom and RightFirst walks each row left to right.
        /// With 6 rows, DownFirst maps index 9 to column 1, row 3; with 10 columns, RightFirst maps
        /// 23 to column 3, row 2. Before Load both counts are 0 and the division throws.
        /// </summary>
        public Image Item(int Index)
        {
            int x = 0, y = 0;
            switch (Direction) {
                case enumDirection.DownFirst:
                    x = Index / _Rows;
                    y = Index % _Rows;
                    break;
                case enumDirection.RightFirst:
                    y = Index / _Cols;
                    x = Index % _Cols;
                    break;
            }
            return Item(x, y);
        }

        /// <summary>
        /// Returns a new transparent 32-bit bitmap, owned by the caller, holding the cell at column
        /// x, row y.
        /// </summary>
        public Image Item(int x, int y)
        {
            Bitmap icon = new Bitmap(_iconsize.Width, _iconsize.Height, PixelFormat.Format32bppArgb);
            Graphics g = Graphics.FromImage(icon);
            g.Clear(Color.Transparent);
            Rectangle source = new Rectangle(new Point(checked(x * _iconsize.Width), checked(y * _iconsize.Height)), _iconsize);
            g.DrawImage(_pb.Image, new Rectangle(new Point(0, 0), _iconsize), source, GraphicsUnit.Pixel);
            g.Dispose();
            return icon;
        }

        /// <summary>
        /// For RightFirst, integer division by the scaled icon size gives whole cells, and the row
        /// is multiplied by the sheet's column count. At scale 1 with 32-pixel icons on a
        /// 320-pixel-wide sheet, point (70, 40) is column 2, row 1, index 12.
        /// </summary>
        private int xy_to_index(int x, int y, decimal scale)
        {
            int index = 0;
            if (Direction == enumDirection.RightFirst) {
                int width = Convert.ToInt32(_iconsize.Width * scale);
                int height = Convert.ToInt32(_iconsize.Height * scale);
                decimal col = x / width;
                decimal row = y / height;
                index = checked((int) Math.Round(Convert.ToDouble(col) + Convert.ToDouble(row) * ((double) _pb.Width / (double) _iconsize.Width)));
            }
            return index;
        }

        /// <summary>
        /// Encoding.UTF8 turns codepoints above 0xFFFF into a surrogate pair and replaces the five-
        /// and six-byte forms, which it does not accept, with U+FFFD.
        /// </summary>
        public string Unescape(uint codepoint)
        {
            return System.Text.Encoding.UTF8.GetString(Unescape_byte(codepoint));
        }

        /// <summary>
        /// Each shift pair isolates one bit field: shifting left drops the higher bits and shifting
        /// right drops the lower ones. For 233 the two-byte branch gives 0xC0 | (233 &gt;&gt; 6) =
        /// 0xC3 and 0x80 | (233 &amp; 63) = 0xA9.
        /// </summary>
        public byte[] Unescape_byte(uint codepoint)
        {
            byte[] bytes;
            unchecked
            {
                if (codepoint < 128) {
                    // 1 byte
                    bytes = new byte[] {(byte) codepoint};
                } else if (codepoint < 2048) {
                    // 2 byte: 110xxxxx 10xxxxxx
                    bytes = new byte[] {(byte) (0xC0 | (codepoint << 21) >> 27), (byte) (0x80 | (codepoint << 26) >> 26)};
                } else if (codepoint < 65536) {
                    // 3 byte: 1110xxxx 10xxxxxx 10xxxxxx
                    bytes = new byte[] {(byte) (0xE0 | (codepoint << 16) >> 28), (byte) (0x80 | (codepoint << 20) >> 26), (byte) (0x80 | (codepoint << 26) >> 26)};
                } else if (codepoint < 2097152) {
                    // 4 byte: 11110xxx 10xxxxxx 10xxxxxx 10xxxxxx
                    bytes = new byte[] {(byte) (0xF0 | (codepoint << 11) >> 29), (byte) (0x80 | (codepoint << 14) >> 26), (byte) (0x80 | (codepoint << 20) >> 26), (byte) (0x80 | (codepoint << 26) >> 26)};
                } else if (codepoint < 67108864) {
                    // 5 byte
                    bytes = new byte[] {(byte) (0xF8 | (codepoint << 6) >> 30), (byte) (0x80 | (codepoint << 8) >> 26), (byte) (0x80 | (codepoint << 14) >> 26), (byte) (0x80 | (codepoint << 20) >> 26), (byte) (0x80 | (codepoint << 26) >> 26)};
                } else {
                    // 6 byte
                    bytes = new byte[] {(byte) (0xFC | (codepoint << 1) >> 31), (byte) (0x80 | (codepoint << 2) >> 26), (byte) (0x80 | (codepoint << 8) >> 26), (byte) (0x80 | (codepoint << 14) >> 26), (byte) (0x80 | (codepoint << 20) >> 26), (byte) (0x80 | (codepoint << 26) >> 26)};
                }
            }
            return bytes;
        }

        /// <summary>
        /// Adds a fixed base to the cell index found under (x, y).
        /// </summary>
        public int Codepoint(int x, int y, int StartRowCol, int EndRowCol, decimal Scale = 1M)
        {
            int index = xy_to_index(x, y, Scale);
            return checked(128513 + index);
        }

        public string SpecialEscape(int x, int y, int StartRowCol, int EndRowCol, decimal Scale = 1M)
        {
            // Writes the codepoint as upper-case hex between two fixed characters.
            return Unescape(65290u) + Conversion.Hex(Codepoint(x, y, StartRowCol, EndRowCol, Scale)) + Unescape(65291u);
        }

        public string UTF8String(int x, int y, int StartRowCol, int EndRowCol, decimal Scale = 1M)
        {
            return Unescape(checked((uint) Codepoint(x, y, StartRowCol, EndRowCol, Scale)));
        }

        public Image click(int x, int y, int StartRowCol, int EndRowCol, decimal Scale = 1M)
        {
            int index = xy_to_index(x, y, Scale);
            return Item(index);
        }

        /// <summary>
        /// Crops the full-width band of rows from StartRowCol up to, but not including, EndRowCol,
        /// then scales it. With 32-pixel icons, rows 2 to 5 take source y 64 and height 96, and
        /// scale 0.5 makes the result 48 pixels high and half the sheet wide. EndRowCol must exceed
        /// StartRowCol, as a Bitmap needs a positive height.
        /// </summary>
        public Image Tab(int StartRowCol, int EndRowCol, decimal Scale = 1M)
        {
            int width = Convert.ToInt32(Scale * _pb.Width);
            int height = Convert.ToInt32(Scale * _iconsize.Height * checked(EndRowCol - StartRowCol));
            Bitmap tab = new Bitmap(width, height);
            Rectangle destination = new Rectangle(0, 0, tab.Size.Width, tab.Size.Height);
            Rectangle source = new Rectangle(0, checked(StartRowCol * _iconsize.Height), _pb.Width, checked(_iconsize.Height * (EndRowCol - StartRowCol)));
            Graphics g = Graphics.FromImage(tab);
            g.DrawImage(_pb.Image, destination, source, GraphicsUnit.Pixel);
            g.Dispose();
            return tab;
        }
    }
}
