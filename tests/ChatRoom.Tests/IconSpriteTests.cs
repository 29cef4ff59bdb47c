/*
 * Checks that IconSprite cuts a sheet into cells and maps indexes and clicks onto them. Sheet
 * paints a 12 by 8 bitmap of 4-pixel cells, each coloured by Cell, and AssertCell names the cell
 * an image came from by that colour.
 */
using System.Drawing;
using System.IO;
using Xunit;

namespace ChatRoom.Tests
{
    public class IconSpriteTests
    {
        /// <summary>
        /// A sheet of 3 columns and 2 rows of 4-pixel cells, each cell in a colour of its own.
        /// </summary>
        static Bitmap Sheet()
        {
            Bitmap sheet = new Bitmap(12, 8);
            for (int x = 0; x < 12; x++)
                for (int y = 0; y < 8; y++)
                    sheet.SetPixel(x, y, Cell(x / 4, y / 4));
            return sheet;
        }

        static Color Cell(int x, int y)
        {
            // Red grows by column and green by row, so the six cells get six different colours.
            return Color.FromArgb(255, 40 + x * 60, 40 + y * 60, 7);
        }

        static void AssertCell(int x, int y, Image image)
        {
            Assert.Equal(Cell(x, y), ((Bitmap)image).GetPixel(1, 1));
        }

        [Fact]
        public void CutsCellsByIndexAndPosition()
        {
            IconSprite sprite = new IconSprite();
            sprite.Load(Sheet(), new Size(4, 4));
            AssertCell(2, 1, sprite.Item(2, 1));
            // Index 3 giving column 1, row 1 fits counting down each two-row column first: 3 / 2 =
            // 1 for the column, 3 % 2 = 1 for the row.
            AssertCell(1, 1, sprite.Item(3));
            sprite.Direction = IconSprite.enumDirection.RightFirst;
            // RightFirst counts along each three-cell row instead, so index 3 is row 1, column 0.
            AssertCell(0, 1, sprite.Item(3));
            AssertCell(2, 0, sprite.Item(2));

            string file = Path.GetTempFileName() + ".png";
            Sheet().Save(file);
            IconSprite fromFile = new IconSprite();
            fromFile.Load(file, new Size(4, 4));
            AssertCell(1, 0, fromFile.Item(2));

            Bitmap tab = (Bitmap)sprite.Tab(1, 2);
            Assert.Equal(new Size(12, 4), tab.Size);
            Assert.Equal(Cell(2, 1), tab.GetPixel(9, 1));
        }

        [Fact]
        public void MapsClicksToCellsAndCodepoints()
        {
            IconSprite sprite = new IconSprite();
            sprite.Load(Sheet(), new Size(4, 4));
            sprite.Direction = IconSprite.enumDirection.RightFirst;
            // At scale 2 cells are 8 pixels: (10, 9) is column 1 of row 1, index 4.
            AssertCell(1, 1, sprite.click(10, 9, 0, 0, 2M));
            // 128517 is hex 1F605, the digits the escape below sets between its two delimiters.
            Assert.Equal(128517, sprite.Codepoint(10, 9, 0, 0, 2M));
            Assert.Equal("\uFF0A1F605\uFF0B", sprite.SpecialEscape(10, 9, 0, 0, 2M));
            Assert.Equal(char.ConvertFromUtf32(128517), sprite.UTF8String(10, 9, 0, 0, 2M));
            sprite.Direction = IconSprite.enumDirection.DownFirst;
            Assert.Equal(128513, sprite.Codepoint(10, 9, 0, 0));

            Assert.Equal(new byte[] { 0x41 }, sprite.Unescape_byte(0x41));
            // The expected bytes are UTF-8 encodings, growing from one to four bytes as the code
            // point grows.
            Assert.Equal(new byte[] { 0xC3, 0xA9 }, sprite.Unescape_byte(0xE9));
            Assert.Equal(new byte[] { 0xE2, 0x82, 0xAC }, sprite.Unescape_byte(0x20AC));
            Assert.Equal(new byte[] { 0xF0, 0x9F, 0x98, 0x80 }, sprite.Unescape_byte(0x1F600));
        }
    }
}
