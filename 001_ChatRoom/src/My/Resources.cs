using System.Drawing;
using System.IO;

namespace ChatRoom.My.Resources
{
    /// <summary>
    /// The resources embedded in ChatRoom: the 32-pixel emoji sprite sheet and its index.
    /// </summary>
    internal static class Resources
    {
        internal static Bitmap emoji_png_32
        {
            // GDI+ reads the image from its stream for as long as the bitmap lives, so the stream
            // stays open.
            get { return new Bitmap(typeof(Resources).Assembly.GetManifestResourceStream("ChatRoom.emoji_32.png")); }
        }

        internal static string emoji_json
        {
            get
            {
                using (StreamReader reader = new StreamReader(typeof(Resources).Assembly.GetManifestResourceStream("ChatRoom.emoji.json")))
                    return reader.ReadToEnd();
            }
        }
    }
}
