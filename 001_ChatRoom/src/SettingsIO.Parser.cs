using System.Collections.Generic;
using Microsoft.VisualBasic;

namespace ChatRoom
{
	public partial class SettingsIO
	{
		public partial struct ConfigElement
		{
			/// <summary>
			/// Fills this element from the block that starts at or after lines[start] and returns
			/// the index of the line after the block's end. A class block's SubFields are its
			/// fields and nested blocks; a text block's are its quoted lines, unquoted.
			/// </summary>
			public int SetLines(string[] lines, int start)
			{
				lines = lines ?? new string[0];
				string name = null, value = null, type = null;
				int i = start;
				while (i < lines.Length && !CouldGetBlock(lines[i], ref name, ref value, ref type))
					i++;
				IsBlock = true;
				Type = type;
				Field = name;
				Value = value;

				List<ConfigElement> subFields = new List<ConfigElement>();
				for (i++; i < lines.Length && !EndBlock(Strings.Trim(lines[i])); i++)
				{
					ConfigElement element = new ConfigElement();
					string ignored = null;
					if (Type == "TextBlock")
					{
						string item = Strings.Trim(modTextMan.NoComment(lines[i], "//"));
						if (item == "")
							continue;
						element.Value = item.Substring(1, item.Length - 2);
						subFields.Add(element);
					}
					else if (CouldGetBlock(lines[i], ref ignored, ref ignored, ref ignored))
					{
						i = element.SetLines(lines, i) - 1;
						subFields.Add(element);
					}
					else if (element.GetField(lines[i]))
					{
						element.SubFields = new ConfigElement[0];
						subFields.Add(element);
					}
				}
				SubFields = subFields.ToArray();
				return i + 1;
			}

			/// <summary>
			/// True for a block line: [Class type "name"], [TextBlock String "name"] or
			/// [End kind]; Type gets the first word, Value the second and Name the quoted name.
			/// </summary>
			public bool CouldGetBlock(string text, ref string Name, ref string Value, ref string Type)
			{
				string p = modTextMan.OneSpace(Strings.Trim(modTextMan.NoComment(text, "//")));
				if (!p.StartsWith("[") || !p.EndsWith("]"))
					return false;
				string[] parts = modStrTok.BatchParse(p.Substring(1, p.Length - 2), " ", true);
				switch (Strings.UCase(parts[0]))
				{
					case "CLASS":
					case "TEXTBLOCK":
					case "END":
						Type = parts[0];
						Value = parts.Length > 1 ? parts[1] : "";
						Name = parts.Length > 2 ? parts[2].Trim('"') : "";
						return true;
					default:
						return false;
				}
			}
		}
	}
}
