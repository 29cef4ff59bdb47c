using System.Drawing;
using System.Windows.Forms;

namespace ChatRoom
{
    /// <summary>
    /// The main window: the chat log, the input box under it and the emoji picker beside them.
    /// Enter sends the input box's text to the log.
    /// </summary>
    public class frmParent : Form
    {
        internal readonly RichTextBoxEx txtLog = new RichTextBoxEx();
        internal readonly TextboxEmoji txtInput = new TextboxEmoji();
        internal readonly TextboxEmoji txtEmoji = new TextboxEmoji();

        public frmParent()
        {
            Text = "ChatRoom";
            ClientSize = new Size(600, 400);
            StartPosition = FormStartPosition.Manual;
            Location = My.MySettingsProperty.Settings.MainFormLocation;

            txtLog.Dock = DockStyle.Fill;
            txtInput.Dock = DockStyle.Bottom;
            txtInput.Height = 60;
            txtEmoji.Dock = DockStyle.Right;
            txtEmoji.Width = 160;
            txtEmoji.Font = new Font(FontFamily.GenericMonospace, 16f);
            txtEmoji.EmojiSelector = true;
            // The control added first fills what the docked ones leave.
            Controls.AddRange(new Control[] { txtLog, txtInput, txtEmoji });

            txtLog.InitEmoji();
            txtInput.InitEmoji();
            txtEmoji.InitEmoji("", true);
            txtEmoji.Emoji_Click += (sender, emoji) => txtInput.InsertText(emoji);
            txtInput.KeyDown += txtInput_KeyDown;
        }

        private void txtInput_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Enter)
                return;
            txtLog.SelectionStart = txtLog.TextLength;
            txtLog.InsertText(txtInput.Text);
            txtLog.NewLine();
            txtInput.Text = "";
            e.SuppressKeyPress = true;
        }
    }
}
