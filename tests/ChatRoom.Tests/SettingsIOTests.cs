/*
 * Checks that SettingsIO writes an object's public properties to a text file and reads them back
 * into another object. Settings covers value types, strings, string arrays, a Font, a Point and a
 * nested Inner, while LogSettings holds a Font left null. The tests write with WriteFile and read
 * with ReadFile, inspect the raw lines, feed a hand-written file, and expect false for a missing,
 * read-only or unnamed file.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace ChatRoom.Tests
{
    public class Inner
    {
        public int Depth { get; set; }
        public string Label { get; set; }
    }

    public class Settings
    {
        public int Port { get; set; }
        public short Retries { get; set; }
        public ushort Channel { get; set; }
        public long Size { get; set; }
        public bool Enabled { get; set; }
        public double Ratio { get; set; }
        public float Scale { get; set; }
        public DateTime Started { get; set; }
        public byte Level { get; set; }
        public char Mark { get; set; }
        public string Title { get; set; }
        public string[] One { get; set; }
        public string[] Three { get; set; }
        /// <summary>
        /// Starts with a font, unlike LogSettings.LogFont, whose null the reading test expects to
        /// be kept.
        /// </summary>
        public Font Font { get; set; } = new Font(FontFamily.GenericSansSerif, 8f);
        public Point Location { get; set; }
        /// <summary>
        /// Starts non-null; the hand-edited file fills its Depth from a nested class block.
        /// </summary>
        public Inner Inner { get; set; } = new Inner();
    }

    public class LogSettings
    {
        public Font LogFont { get; set; }
        public int Port { get; set; }
    }

    public class SettingsIOTests
    {
        static string TempFile()
        {
            return Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".cfg");
        }

        [Fact]
        public void WrittenSettingsReadBackIntoAFreshObject()
        {
            // Saved and read where a comma is the decimal separator.
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            // de-DE formats 2.75 as 2,75, so Ratio and Scale come back only if writing and reading
            // treat the comma the same way.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            Settings saved = new Settings
            {
                Port = 8080, Retries = -7, Channel = 65000, Size = 1234567890123, Enabled = true, Ratio = 2.75, Scale = 0.5f,
                Started = new DateTime(2026, 12, 16, 9, 30, 15), Level = 200, Mark = 'Z', Title = "hello world",
                One = new[] { "solo" }, Three = new[] { "a", "b b", "c" },
                Font = new Font(FontFamily.GenericMonospace, 12f, FontStyle.Bold), Location = new Point(10, -20),
                Inner = new Inner { Depth = 3, Label = "deep" }
            };
            string file = TempFile();
            Assert.True(new SettingsIO(file, saved, "Main").WriteFile());

            string[] lines = File.ReadAllLines(file);
            // The first line names the class by its full type name and the object by the name
            // given to the constructor.
            Assert.StartsWith("[Class ChatRoom.Tests.Settings \"Main\"]", lines[0]);
            Assert.Contains("    [TextBlock String \"Three\"]", lines);
            Assert.Contains("        \"b b\"", lines);
            Assert.Contains("    [End TextBlock]", lines);
            // Level 200 is written after the semicolon as &HC8, its value in hex.
            Assert.Contains("    [Byte]         Level ; &HC8", lines);
            // Names start in one column whatever the length of the type tag, so Port, Enabled and
            // Retries share an index.
            int column = lines.First(l => l.Contains("[Int32]")).IndexOf("Port");
            Assert.Equal(column, lines.Single(l => l.Contains("[Boolean]")).IndexOf("Enabled"));
            Assert.Equal(column, lines.Single(l => l.Contains("[Int16]")).IndexOf("Retries"));

            Settings read = new Settings();
            Assert.True(new SettingsIO(file, read, "Main").ReadFile());
            Assert.Equal(8080, read.Port);
            Assert.Equal(-7, read.Retries);
            Assert.Equal(65000, read.Channel);
            Assert.Equal(1234567890123, read.Size);
            Assert.True(read.Enabled);
            Assert.Equal(2.75, read.Ratio);
            Assert.Equal(0.5f, read.Scale);
            // A DateTime with whole seconds has to survive the round trip exactly.
            Assert.Equal(saved.Started, read.Started);
            Assert.Equal(200, read.Level);
            Assert.Equal('Z', read.Mark);
            Assert.Equal("hello world", read.Title);
            Assert.Equal(new[] { "solo" }, read.One);
            Assert.Equal(new[] { "a", "b b", "c" }, read.Three);
            Assert.Equal(saved.Font.Name, read.Font.Name);
            Assert.Equal(12f, read.Font.Size);
            Assert.Equal(FontStyle.Bold, read.Font.Style);
            Assert.Equal(new Point(10, -20), read.Location);
            Assert.Equal(3, read.Inner.Depth);
            Assert.Equal("deep", read.Inner.Label);
            Thread.CurrentThread.CurrentCulture = culture;
        }

        [Fact]
        public void NullFontIsLeftAndLaterPropertiesStillRead()
        {
            string file = TempFile();
            LogSettings saved = new LogSettings { LogFont = new Font(FontFamily.GenericMonospace, 9f), Port = 4242 };
            Assert.True(new SettingsIO(file, saved, "Log").WriteFile());

            LogSettings read = new LogSettings();
            Assert.True(new SettingsIO(file, read, "Log").ReadFile());
            // LogFont was written with a value yet stays null in the fresh object, and Port, which
            // comes after it, is still read.
            Assert.Null(read.LogFont);
            Assert.Equal(4242, read.Port);
        }

        [Fact]
        public void HandEditedFileReadsBack()
        {
            string file = TempFile();
            // Comment lines, blank lines, uneven indents, trailing // comments and a // inside a
            // quoted string are all accepted, and the nested Inner block is matched by its quoted
            // name.
            File.WriteAllLines(file, new[]
            {
                "// edited by hand",
                "[Class ChatRoom.Tests.Settings \"Main\"]",
                "",
                "      [Int32]     Port   ;   9000    // the port",
                "  [String]  Title ; \"see http://x.example\"",
                "   [Class ChatRoom.Tests.Inner   \"Inner\"]   // nested",
                "       [Int32] Depth ; 5",
                "   [End Class]",
                "[End Class]"
            });
            Settings read = new Settings { Retries = 4 };
            Assert.True(new SettingsIO(file, read, "Main").ReadFile());
            Assert.Equal(9000, read.Port);
            Assert.Equal("see http://x.example", read.Title);
            Assert.Equal(5, read.Inner.Depth);
            // Retries is not in the file, so the value set before reading is kept.
            Assert.Equal(4, read.Retries);
        }

        [Fact]
        public void MissingOrReadOnlyFilesAndNoFileNameFail()
        {
            Settings settings = new Settings();
            Assert.False(new SettingsIO(TempFile(), settings, "Main").ReadFile());

            string file = TempFile();
            File.WriteAllText(file, "kept");
            File.SetAttributes(file, FileAttributes.ReadOnly);
            // Writing fails on a read-only file and leaves its contents untouched.
            Assert.False(new SettingsIO(file, settings, "Main").WriteFile());
            Assert.Equal("kept", File.ReadAllText(file));
            SettingsIO moved = new SettingsIO(file, settings, "Main");
            moved.Filename = TempFile();
            // Changing Filename after construction points the read at a file that does not exist.
            Assert.False(moved.ReadFile());

            SettingsIO noFile = new SettingsIO(settings, "Main");
            // Without a file name both operations fail and Text stays null.
            Assert.False(noFile.WriteFile());
            Assert.False(noFile.ReadFile());
            Assert.Null(noFile.Text);
        }
    }
}
