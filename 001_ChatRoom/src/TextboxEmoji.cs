/*
 * Shows text in which emoji characters and emoticon strings are drawn as sprite icons and web
 * addresses become clickable links. It can also act as a read-only picker that reports the emoji
 * clicked. One static sprite and icon dictionary, built once from embedded PNG and JSON resources,
 * is shared by every instance. InitEmoji must run on each instance before its text changes, as it
 * creates the image style and subscribes the restyling handler. Each text change restyles the
 * changed range and appends the link ranges found to blockDescs; mouse moves record the character
 * under the pointer, and a mouse down looks that place up to open its link.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Drawing;
using System.Diagnostics;
using System.Windows.Forms;
using FastColoredTextBoxNS;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


namespace ChatRoom
{
	public class TextboxEmoji : TextboxHyperlink
	{
		
		public delegate void Emoji_ClickEventHandler(TextboxEmoji Sender, string Emoji);
		private Emoji_ClickEventHandler Emoji_ClickEvent;
		public event Emoji_ClickEventHandler Emoji_Click
		{
			add
			{
				Emoji_ClickEvent = (Emoji_ClickEventHandler) System.Delegate.Combine(Emoji_ClickEvent, value);
			}
			remove
			{
				Emoji_ClickEvent = (Emoji_ClickEventHandler) System.Delegate.Remove(Emoji_ClickEvent, value);
			}
		}

		public enum enumUTF16Type
		{
			Start,
			Mid,
			Normal
		}

		/// <summary>
		/// The 26 regional indicator symbols, which pair up into flags.
		/// </summary>
		private bool is_regional(int codepoint)
		{
			return codepoint >= 0x1F1E6 && codepoint <= 0x1F1FF;
		}

		/// <summary>
		/// The mask keeps the top six bits, so 0xD800 matches high surrogates 0xD800 to 0xDBFF and
		/// 0xDC00 matches low surrogates 0xDC00 to 0xDFFF; 0xD83D gives Start.
		/// </summary>
		private enumUTF16Type utf16_type(char c)
		{
			if ((c & 0xFC00) == 0xD800)
				return enumUTF16Type.Start;
			else if ((c & 0xFC00) == 0xDC00)
				return enumUTF16Type.Mid;
			else
				return enumUTF16Type.Normal;
		}

		/// <summary>
		/// Set by the first InitEmoji, so the shared sprite and dictionary are loaded once per
		/// process.
		/// </summary>
		private static bool _InitShared = false;
		private static bool InitShared {
			get {
				return _InitShared;
			}
			set {
				_InitShared = value;
			}
		}
		
		// static 
		static IconSprite sprite = new IconSprite();
		/// <summary>
		/// Maps each emoji string, and each emoticon alias from the JSON, to its icon; every text
		/// box reads this one dictionary through its style's ImagesByText.
		/// </summary>
		static Dictionary<string, Image> emoji_icons;

		// local
		GifImageStyle style;
		/// <summary>
		/// Matches regex metacharacters; the replacement \$0 puts a backslash before each one, so
		/// the emoticon :) becomes the pattern :\).
		/// </summary>
		static string RegexSpecSymbolsPattern = @"[\^\$\[\]\(\)\.\\\*\+\|\?\{\}]";
		public TextStyle linkStyle;
		TextStyle visitedLinkStyle;
		/// <summary>
		/// Link ranges found by TextChanged and searched by GetDesc; KeyPressed replaces the list
		/// and rebuilds it from the whole text.
		/// </summary>
		List<BlockDesc> blockDescs = new List<BlockDesc>();

		// local for emojiSelector
		Point lastMouseCoord;
		/// <summary>
		/// Character under the pointer, set by OnMouseMove and read by OnMouseDown; emptyPlace
		/// marks a pointer that is away from any character.
		/// </summary>
		Place lastPlace;
		readonly Place emptyPlace = new Place(-1, -1);

		public TextboxEmoji()
		{
			DoubleClick += TextboxEmoji_DoubleClick;
			Click += TextboxEmoji_Click;
			KeyPressed += TextboxEmoji_KeyPressed;
			linkStyle = new TextStyle(Brushes.Blue, null, FontStyle.Underline);
			visitedLinkStyle = new TextStyle(Brushes.Brown, null, FontStyle.Underline);
		}

		private static Image img(int x, int y)
		{
			return sprite.Item(x, y);
		}

		private Image img(string filename)
		{
			// Val reads the name as hexadecimal through the &H prefix; subtracting the fixed base
			// gives a linear index walked in the sprite's Direction.
			int x = (int) Math.Round(Conversion.Val("&H" + filename) - 128096);
			return sprite.Item(x);
		}

		/// <summary>
		/// Encodes like IconSprite.Unescape_byte and decodes with Encoding.UTF8, so a codepoint
		/// above 0xFFFF becomes a two-char surrogate pair.
		/// </summary>
		private static string Unescape(uint codepoint)
		{
			byte[] bytes = Unescape_utf8byte(codepoint);
			return System.Text.Encoding.UTF8.GetString(bytes);

		}

		private static byte[] Unescape_utf8byte(uint codepoint)
		{

			byte[] bytes;
			unchecked
			{
				// 1 byte 
				if (codepoint < 128) {
					bytes = new byte[] {(byte) ((codepoint))};
				} else if (codepoint < 2048) {
					// 2 byte 
					// 110xxxxx 10xxxxxx
					bytes = new byte[] {(byte) ((0xC0 | (codepoint << 21) >> 27)), (byte) (0x80 | (codepoint << 26) >> 26)};
				} else if (codepoint < 65536) {
					// 3 byte
					// 1110xxxx 10xxxxxx 10xxxxxx
					bytes = new byte[] {(byte) (0xE0 | (codepoint << 16) >> 28), (byte) (0x80 | (codepoint << 20) >> 26), (byte) (0x80 | (codepoint << 26) >> 26)};
				} else if (codepoint < 2097152) {
					// 4 byte
					// 11110xxx 10xxxxxx 10xxxxxx 10xxxxxx
					bytes = new byte[] {(byte) (0xF0 | (codepoint << 11) >> 29), (byte) (0x80 | (codepoint << 14) >> 26), (byte) (0x80 | (codepoint << 20) >> 26), (byte) (0x80 | (codepoint << 26) >> 26)};
				} else if (codepoint < 67108864) {
					// 5 byte
					bytes = new byte[] {(byte) (0xF8 | (codepoint << 6) >> 30), (byte) (0x80 | (codepoint << 8) >> 26), (byte) (0x80 | (codepoint << 14) >> 26), (byte) (0x80 | (codepoint << 20) >> 26), (byte) (0x80 | (codepoint << 26) >> 26)};
				} else {
					// 6 byte
					bytes = new byte[] {(byte) (0xFC | (codepoint << 1) >> 31), (byte) (0x80 | (codepoint << 2) >> 26), (byte) (0x80 | (codepoint << 8) >> 26), (byte) (0x80 | (codepoint << 14) >> 26), (byte) (0x80 | (codepoint << 20) >> 26), (byte) (0x80 | (codepoint << 26) >> 26)};
				}

				return bytes;

			}

		}

		public static void InitEmojiShared()
		{
			
			emoji_icons = new Dictionary<string, Image>();
			
			// Every cell is 32 by 32 pixels, so the JSON x and y values are a cell's column and
			// row, not pixels.
			sprite.Load(ChatRoom.My.Resources.Resources.emoji_png_32, new Size(32, 32));
			
			string key;
			JObject cell;
			object obj = JsonConvert.DeserializeObject(ChatRoom.My.Resources.Resources.emoji_json);

			try {
				// The JSON holds categories, each mapping dash-separated hex codepoints to a cell;
				// a name with two parts yields two concatenated characters.
				foreach (JProperty o in ((JObject) obj).Properties()) {
					foreach (JProperty p in o.Value) {
						key = "";
						var splits = p.Name.Split('-');
						for(int i=0; i<splits.Length; i++) {
							string val = splits[i];
							key += Unescape(Convert.ToUInt32(val, 16));
						}
						// Add emoticon as icon
						
						cell = (JObject) p.Value;
						// Add throws on a duplicate key. That ends the whole load at that point
						// through the catch below, leaving the dictionary partly filled and
						// showing the message.
						emoji_icons.Add(key, img((int) Math.Round(Conversion.Val(cell["x"])), (int) Math.Round(Conversion.Val(cell["y"]))));

						foreach (JToken o_emoticon in p.Value["emoticon"]) {
							emoji_icons.Add(Conversions.ToString(((JValue) o_emoticon).Value), img((int) Math.Round(Conversion.Val(cell["x"])), (int) Math.Round(Conversion.Val(cell["y"]))));
						}
					}
				}

			} catch (Exception ex) {
				Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly);
			}
			
		}

		/// <summary>
		/// An empty Category_Name takes every category. With UpdateText the box is filled with
		/// every emoji of the chosen categories in JSON order, and a parse failure there is
		/// ignored, keeping what was built. The style is attached and the handler subscribed before
		/// Text is set, so the new text is restyled at once.
		/// </summary>
		public void InitEmoji(string Category_Name = "", bool UpdateText = false)
		{
			if (!InitShared)
				InitEmojiShared();
			InitShared = true;
			string text = "";
			
			//Add emoji to text
			if (UpdateText == true) {
				string emoji;
				object obj = JsonConvert.DeserializeObject(ChatRoom.My.Resources.Resources.emoji_json);
				try {
					foreach (JProperty o in ((JObject) obj).Properties()) {
						if ((Category_Name == "" || Category_Name == o.Name)) {
							foreach (JProperty p in o.Value) {
								emoji = "";
								var splits = p.Name.Split('-');
								for (int i = 0; i < splits.Length; i++) {
									string val = splits[i];
									emoji += Unescape(Convert.ToUInt32(val, 16));
								}
								text = text + emoji;
							}
						}
					}
				} catch (Exception) {
				}
			}
			
			// Set Emoticon
			style = new GifImageStyle(this);
			style.ImagesByText = emoji_icons;
			this.WordWrap = true;
			TextChanged += TextboxEmoji_TextChanged;
			if (UpdateText == true)
				this.Text = text;
		}

		private void TextboxEmoji_TextChanged(object sender, TextChangedEventArgs e)
		{
			// Clearing first removes styles from text that no longer matches, such as a partly
			// deleted emoticon.
			e.ChangedRange.ClearStyle(StyleIndex.All);
			// Set Emoticon
			
			foreach (var emoji in style.ImagesByText.Keys) {
				// Keys are used as regex patterns, so they are escaped; each key costs one search
				// over the changed range.
				var emoji_pattern = Regex.Replace(emoji, RegexSpecSymbolsPattern, @"\$0");
				e.ChangedRange.SetStyle(style, emoji_pattern);
			}
			
			// Set link
			var linkRegex = new Regex(@"\b\({0,1}((http://www\.|http://|https://|ftp://)[^,""\s<)]*)\b", RegexOptions.IgnoreCase | RegexOptions.Compiled);
			e.ChangedRange.SetStyle(linkStyle, linkRegex);
			BlockDesc blockDesc;
			foreach (var r in e.ChangedRange.GetRanges(linkRegex)) {
				blockDesc = new BlockDesc();
				blockDesc.Start = r.Start;
				blockDesc.End = r.End;
				blockDesc.URL = r.Text;
				blockDescs.Add(blockDesc);
			}
			
			linkRegex = new Regex(@"\b\({0,1}(?<url>(www|ftp)\.[^ ,""\s<)]*)\b", RegexOptions.IgnoreCase | RegexOptions.Compiled);
			foreach (var r in e.ChangedRange.GetRanges(linkRegex)) {
				//skip, if already is link
				if (GetStylesOfChar(r.Start).Contains(linkStyle))
					continue;
				r.SetStyle(linkStyle);
				blockDesc = new BlockDesc();
				blockDesc.Start = r.Start;
				blockDesc.End = r.End;
				blockDesc.URL = r.Text;
				blockDescs.Add(blockDesc);
			}
		}

		/// <summary>
		/// 获得当前位置附近的超链接
		/// </summary>
		/// <param name="place"></param>
		/// <returns></returns>
		private BlockDesc GetDesc(Place place)
		{
			
			// A zero-length probe at place. BinarySearch returns the entry that BlockDesc's
			// comparison reports equal to it, or a negative index, which gives null.
			BlockDesc blockDesc = new BlockDesc();
			blockDesc.Start = place;
			blockDesc.End = place;
			// Entries are appended in the order they are found, so they are sorted by the ordering
			// BlockDesc defines before the binary search.
			blockDescs.Sort();
			int index = blockDescs.BinarySearch(blockDesc);
			if (index >= 0) {
				return blockDescs[index];
			} else {
				return null;
			}

		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			
			lastMouseCoord = e.Location;
			Cursor = Cursors.IBeam;
			lastPlace = PointToPlace(lastMouseCoord);
			var p = PlaceToPoint(lastPlace);
			var distance = default(Point);
			distance.X = Math.Abs(p.X - lastMouseCoord.X);
			distance.Y = Math.Abs(p.Y - lastMouseCoord.Y);
			bool needLastPlace = false;
			// With a CharWidth of 8, a pointer more than 16 pixels sideways from the nearest
			// character's position counts as off the text and keeps the I-beam.
			if (distance.X > CharWidth * 2 | distance.Y > CharHeight * 2)// mouse far away from selected symbol
				lastPlace = emptyPlace;// no highlight
			else
				needLastPlace = true;
			if (needLastPlace) {
				//get styles under mouse
				var styles = GetStylesOfChar(lastPlace);
				if (styles.Contains(linkStyle) | styles.Contains(visitedLinkStyle))
					Cursor = Cursors.Hand;// if has - change cursor to hand
			}
		}


		protected override void OnMouseDown(MouseEventArgs e)
		{
			var Link = GetDesc(lastPlace);
			if (Link != null && !string.IsNullOrEmpty(Link.URL)) {
				string target = ToLinkUri(Link.URL);
				if (target != null)
					BeginInvoke((System.Windows.Forms.MethodInvoker) delegate { Process.Start(target); });
			}
			base.OnMouseDown(e);
		}

		private static string ToLinkUri(string text)
		{
			string url = text.TrimStart('(');
			if (!Regex.IsMatch(url, @"^(http|https|ftp)://", RegexOptions.IgnoreCase))
				url = (url.StartsWith("ftp.", StringComparison.OrdinalIgnoreCase) ? "ftp://" : "http://") + url;
			Uri uri;
			if (Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps || uri.Scheme == Uri.UriSchemeFtp))
				return uri.AbsoluteUri;
			return null;
		}

		private bool _emojiselector = false;
		public bool EmojiSelector {
			get {
				return _emojiselector;
			}
			// Setting true makes the box a read-only picker; setting false only clears the flag
			// and keeps those settings.
			set {
				_emojiselector = value;
				if (_emojiselector) {
					BackColor = System.Windows.Forms.Control.DefaultBackColor;
					this.ImeMode = System.Windows.Forms.ImeMode.On;
					ReadOnly = true;
					CaretVisible = false;
					ShowLineNumbers = false;
					Cursor = Cursors.Hand;
				}
			}
		}

		private void TextboxEmoji_DoubleClick(object sender, EventArgs e)
		{
			raise_emoji();
		}
		private void TextboxEmoji_Click(object sender, EventArgs e)
		{
			raise_emoji();
		}

		/// <summary>
		/// Starts at SelectionStart. A plain character reports nothing. On a low surrogate, it
		/// steps back to the high surrogate. The reported string is the high surrogate plus the low
		/// surrogates that follow it, or the whole flag for a regional indicator. Empty text never
		/// enters the loop.
		/// </summary>
		public void raise_emoji()
		{
			if (EmojiSelector) {
				string emoji;
				char c = '\0';
				int pos = this.SelectionStart;
				int textLength = this.Text.Length;
				// The loop runs again only after the Mid case has moved pos back to the unit that
				// begins the character.
				while (pos >= 0 & pos < textLength) {
					c = this.Text[pos];
					switch (utf16_type(c)) {
						case enumUTF16Type.Normal:
							return;

						case enumUTF16Type.Start:
							int next_offset = pos;
							do {
								next_offset += 1;
							} while (next_offset < textLength && utf16_type(this.Text[next_offset]) == enumUTF16Type.Mid);
							// A flag is two regional indicators. Counted from the start of a run of
							// them, every other one begins a flag and takes the next one with it.
							if (is_regional(char.ConvertToUtf32(this.Text, pos))) {
								int run = pos;
								while (run >= 2 && char.IsHighSurrogate(this.Text[run - 2]) && is_regional(char.ConvertToUtf32(this.Text, run - 2)))
									run -= 2;
								// pos - run is a char offset from the start of the run; each
								// indicator is 2 chars and each flag 4, so the remainder is 0 or
								// 2. With the run at 10 and a click at 16, pos moves to 14 and the
								// flag is chars 14 to 17.
								pos -= (pos - run) % 4;
								next_offset = pos + 2;
								if (next_offset + 1 < textLength && is_regional(char.ConvertToUtf32(this.Text, next_offset)))
									next_offset += 2;
							}
							// Perform the emoji click event
							emoji = this.Text.Substring(pos, next_offset - pos);
							var ev = Emoji_ClickEvent;
							if (ev != null)
								ev(this, emoji);
							return;

						case enumUTF16Type.Mid:
							do {
								pos -= 1;
							} while (utf16_type(this.Text[pos]) == enumUTF16Type.Mid & pos > 0);
							break;
					}
				}
			}
			
		}

		private void TextboxEmoji_KeyPressed(object sender, KeyPressEventArgs e)
		{
			// rebuild link blockDescs from the whole text if keypressed, as typing moves the links
			blockDescs = new List<BlockDesc>();
			TextboxEmoji_TextChanged(this, new TextChangedEventArgs(Range));
		}
	}
}
