using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ChatRoom.My;
using FastColoredTextBoxNS;
using Xunit;

namespace ChatRoom.Tests
{
    public class ChatRoomTests
    {
        const string AllEmoji = "😀🙂😉🙁👍🇺🇸🇩🇪";

        [Fact]
        public void ApplicationOpensMainFormWithFilledPickerAndEndsWhenItCloses()
        {
            string picker = null;
            Timer timer = new Timer();
            timer.Interval = 200;
            timer.Tick += (s, e) =>
            {
                timer.Stop();
                frmParent form = MyProject.Forms.frmParent;
                picker = form.Visible ? form.txtEmoji.Text : null;
                form.Close();
            };
            timer.Start();
            MyProject.Application.Run(new string[0]);
            Assert.Equal(AllEmoji, picker);
        }

        [Fact]
        public void MessageShowsEmojiAsImagesAndLinks()
        {
            frmParent form = new frmParent();
            form.Show();
            form.txtInput.Text = "hi 😀 :) http://example.com/x";
            Ui.Raise(form.txtInput, "OnKeyDown", new KeyEventArgs(Keys.Enter));
            Assert.Equal("hi 😀 :) http://example.com/x\n", form.txtLog.Text);
            Assert.Equal("", form.txtInput.Text);

            GifImageStyle images = form.txtLog.GetStylesOfChar(new Place(3, 0)).OfType<GifImageStyle>().Single();
            Assert.Contains(images, form.txtLog.GetStylesOfChar(new Place(7, 0)));
            Assert.Contains(form.txtLog.linkStyle, form.txtLog.GetStylesOfChar(new Place(9, 0)));
            Assert.Empty(form.txtLog.GetStylesOfChar(new Place(0, 0)));

            // The sprite sheet is a blank placeholder, so the emoticon gets a red image to find.
            Bitmap red = new Bitmap(8, 8);
            using (Graphics g = Graphics.FromImage(red))
                g.Clear(Color.Red);
            images.ImagesByText[":)"] = red;
            Bitmap shot = new Bitmap(form.txtLog.Width, form.txtLog.Height);
            using (Graphics g = Graphics.FromImage(shot))
                Ui.Raise(form.txtLog, "OnPaint", new PaintEventArgs(g, form.txtLog.ClientRectangle));
            Point smiley = form.txtLog.PlaceToPoint(new Place(6, 0));
            Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(smiley.X + 3, smiley.Y + 3).ToArgb());

            // Started here, a link's text names a program under the working folder.
            string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            foreach (string link in new[] { "example.com/x", "www.a.example/y" })
            {
                string program = Path.Combine(folder, "http:/" + link);
                Directory.CreateDirectory(Path.GetDirectoryName(program));
                File.WriteAllText(program, "#!/bin/sh\necho started >> " + folder + "/" + link.Substring(0, 3) + "\n");
                System.Diagnostics.Process.Start("chmod", "+x " + program).WaitForExit();
            }
            string current = Environment.CurrentDirectory;
            Environment.CurrentDirectory = folder;
            try
            {
                Ui.Click(form.txtLog, new Place(12, 0));
                Ui.PumpUntil(() => File.Exists(folder + "/exa"));
                // Typed links stay clickable, a www link too though it is found after the http one.
                foreach (char c in "www.a.example/y http://b.example/z")
                    Ui.Raise(form.txtInput, "OnKeyPress", new KeyPressEventArgs(c));
                Ui.Click(form.txtInput, new Place(2, 0));
                Ui.PumpUntil(() => File.Exists(folder + "/www"));
            }
            finally
            {
                Environment.CurrentDirectory = current;
            }

            form.txtLog.AppendURL("https://chat.example/help");
            Point help = form.txtLog.PlaceToPoint(new Place(3, 1));
            Ui.Raise(form.txtLog, "OnMouseMove", new MouseEventArgs(MouseButtons.None, 0, help.X + 1, help.Y + 1, 0));
            Ui.PumpUntil(() => form.txtLog.ToolTip.GetToolTip(form.txtLog) == "https://chat.example/help");
            form.Close();
        }

        [Fact]
        public void PickerReportsWholeEmojiAndInsertsIt()
        {
            frmParent form = new frmParent();
            form.Show();
            Ui.Click(form.txtEmoji, new Place(1, 0));
            Ui.Click(form.txtEmoji, new Place(13, 0));
            Ui.Click(form.txtEmoji, new Place(14, 0));
            Assert.Equal("😀🇺🇸🇩🇪", form.txtInput.Text);
            form.Close();

            TextboxEmoji picker = new TextboxEmoji();
            picker.Size = new Size(300, 100);
            picker.EmojiSelector = true;
            picker.InitEmoji();
            picker.Text = "a🇩🇪🇺🇸😀";
            List<string> raised = new List<string>();
            picker.Emoji_Click += (s, emoji) => raised.Add(emoji);
            Ui.Click(picker, new Place(0, 0));
            Assert.Empty(raised);
            Ui.Click(picker, new Place(7, 0));
            Ui.Click(picker, new Place(9, 0));
            Assert.Equal(new[] { "🇺🇸", "😀" }, raised);
        }

        [Fact]
        public void HyperlinkBoxCutsTextIntoRunsAndLinks()
        {
            TextboxHyperlink box = new TextboxHyperlink();
            box.InsertText("see http://a.example/x and https://b.example now");
            box.AppendURL("ftp://c.example");
            Assert.Equal("see http://a.example/x and https://b.example nowftp://c.example", box.Text);
            List<BlockDesc> blocks = Ui.Field<List<BlockDesc>>(box, typeof(TextboxHyperlink), "blockDescs");
            Assert.Equal(new[] { "http://a.example/x", "https://b.example", "ftp://c.example" }, blocks.Select(b => b.URL));
            Assert.Equal(new Place(27, 0), blocks[1].Start);
            Style link = Ui.Field<Style>(box, typeof(TextboxHyperlink), "linkStyle");
            Assert.Contains(link, box.GetStylesOfChar(new Place(4, 0)));
            Assert.Contains(link, box.GetStylesOfChar(new Place(50, 0)));
            Assert.Empty(box.GetStylesOfChar(new Place(23, 0)));
        }

        [Fact]
        public void LogReportsScrolledToBottomOnKeyUp()
        {
            RichTextBoxEx log = new RichTextBoxEx();
            log.Size = new Size(200, 100);
            log.Text = string.Join("\n", Enumerable.Range(1, 40));
            int raised = 0;
            log.ScrolledToBottom += (s, e) => raised++;
            Ui.Raise(log, "OnKeyUp", new KeyEventArgs(Keys.Down));
            Assert.Equal(0, raised);
            log.Text = "one\ntwo";
            Ui.Raise(log, "OnKeyUp", new KeyEventArgs(Keys.Down));
            Assert.Equal(1, raised);
        }
    }
}
