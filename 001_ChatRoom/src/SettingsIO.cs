/*
 * Saves an object graph to a bracketed, indented text file and loads it back, using reflection
 * over the properties that ask to be serialized. WriteSetting walks the object recursively and
 * builds the text. WriteFile writes that text through one open file number and keeps it in Text.
 * ReadFile loads the file's lines into the top ConfigElement tree, then ReadSetting walks the live
 * object and fills each property from the element whose Field matches its name. Check sets the
 * read and write flags from Filename, Name and TopLevel, and the two file methods do nothing
 * unless their flag is set.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Globalization;

namespace ChatRoom
{
	public partial class SettingsIO
	{
		public partial struct ConfigElement
		{
			/// <summary>
			/// Field, Value and Type hold one parsed line, with Type being the text between the
			/// brackets; SubFields holds the nested elements that ReadSetting searches by Field.
			/// </summary>
			public string Field;
			public string Value;
			public string Type;
			public ConfigElement[] SubFields;
			public bool IsBlock;

			/// <summary>
			/// Returns true only for a line that CouldGetBlock accepts and that starts with "[END "
			/// once trimmed and upper-cased; any exception yields false.
			/// </summary>
			public bool EndBlock(string text, string type = null)
			{
				bool returnValue;
				string buffer = text;
				string Name = null, Value = null, Type = null;
				if (CouldGetBlock(buffer, ref Name, ref Value, ref Type))
				{
					try
					{
						bool endBlockCore = Strings.UCase(Strings.Trim(text)).StartsWith("[END ");
						if (string.IsNullOrEmpty(type))
							returnValue = endBlockCore;
						else if (endBlockCore)
							returnValue = Strings.UCase(Strings.Trim(text.Substring(4, text.Length - 5))) == type;
						else
							returnValue = false;
					}
					catch
					{
						returnValue = false;
					}
				}
				else
					returnValue = false;
				return returnValue;
			}

			/// <summary>
			/// Fills this element from one line of the form "[Type] Field ; Value" and returns
			/// false for a blank line or when parsing throws; Type may already be set when a later
			/// step fails.
			/// </summary>
			public bool GetField(string text)
			{
				bool returnValue;
				string[] tokenize;
				string p = modTextMan.OneSpace(Strings.Trim(modTextMan.NoComment(text, "//")));
                string buffer = null;
				if (p == "")
					returnValue = false;
				else
				{
					try
					{
						if (p.Substring(0, 1) == "[")
						{
							// For "[String] Title ; \"Lobby\"" the token is "[String", so buffer
							// is "String", and skipping its length plus the two brackets leaves
							// "Title ; \"Lobby\"".
							buffer = modStrTok.StrTok(p, "]", false, true, "\"", "\\").Substring(1);
							Type = buffer;
							p = Strings.Trim(p.Substring(buffer.Length + 2));
						}
						
						// A line that yields fewer than two tokens throws on index 1, which the
						// catch turns into false.
						tokenize = modStrTok.BatchParse(p, ";", true);
                        tokenize[0] = Strings.Trim(tokenize[0]);
                        tokenize[1] = Strings.Trim(tokenize[1]);
                        Field = tokenize[0];
                        Value = tokenize[1];
    
						// Only the plain string type has its outer quotes removed here, so "Lobby"
						// is stored as Value; "String()" values keep their quotes, and ReadSetting
						// strips them.
						if (Strings.LCase(buffer) == "string")
							Value = Value.Substring(1, Value.Length - 2);
						returnValue = true;
					}
					catch
					{
						returnValue = false;
					}
				}

				return returnValue;
			}

			/// <summary>
			/// Runs the same checks as GetField without changing the element, but splits on a
			/// space, so it is true when the rest of the line has at least two space-separated
			/// tokens.
			/// </summary>
			public bool CouldGetField(string text)
			{
				bool returnValue;
				string[] tokenize;
				string p = modTextMan.OneSpace(Strings.Trim(modTextMan.NoComment(text, "//")));

				if (p == "")
					returnValue = false;
				else
				{
					try
					{
						if (p.Substring(0, 1) == "[")
						{
							string buffer = modStrTok.StrTok(p, "]", false, true, "\"", "\\").Substring(1);
							p = Strings.Trim(p.Substring(buffer.Length + 2));
						}
						tokenize = modStrTok.BatchParse(p, " ", true);
						tokenize[0] = Strings.Trim(tokenize[0]);
						tokenize[1] = Strings.Trim(tokenize[1]);
						returnValue = true;
					}
					catch
					{
						returnValue = false;
					}
				}
				return returnValue;
			}
		}

		private string m_Filename = null;
		/// <summary>
		/// m_TopLevel is the object that is written out, and ReadSetting also uses it in place as
		/// the target it fills.
		/// </summary>
		private object m_TopLevel = null;
		private string m_Name = null;
		/// <summary>
		/// mRd and mWr are set only by Check, so they stay false after the one-argument and
		/// two-argument constructors until a property setter runs.
		/// </summary>
		private bool mRd = false;
		private bool mWr = false;
		/// <summary>
		/// m_TopElement is filled in place by SetLines in ReadFile, because the call is made on the
		/// field and not on a copy.
		/// </summary>
		private ConfigElement m_TopElement;

		/// <summary>
		/// m_Text holds the full text produced by the last WriteFile that got as far as writing.
		/// </summary>
		private string m_Text = null;
		public string Text
		{
			get
			{
				return m_Text;
			}
		}

		public SettingsIO()
		{
		}
		
		public ConfigElement TopElement
		{
			get
			{
				return m_TopElement;
			}
		}

		public SettingsIO(string Filename)
		{
			m_Filename = Filename;
		}

		public SettingsIO(object Object, string Name)
		{
			m_TopLevel = Object;
			m_Name = Name;
		}

		public SettingsIO(string Filename, object Object, string Name)
		{
			m_Filename = Filename;
			m_TopLevel = Object;
			m_Name = Name;

			Check();
		}

		/// <summary>
		/// Reads every line of the file into an array, which grows by one slot per line, and then
		/// parses the lines into m_TopElement. Errors from opening the file are not caught here;
		/// only failures inside ReadSetting make the method return false.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		public bool ReadFile()
		{
			int i = 0;
			string[] fileContent = null;
			bool readFileRet = false;
			if (mRd)
			{

				int fNum = FileSystem.FreeFile();

                FileSystem.FileOpen(fNum, m_Filename, OpenMode.Input, OpenAccess.Read, OpenShare.Default, -1);
				while (!FileSystem.EOF(fNum))
				{
                    fileContent = (string[])Utils.CopyArray(fileContent, new string[i + 1]);
                    fileContent[i] = FileSystem.LineInput(fNum);
					i++;
				}

                FileSystem.FileClose(new[] { fNum });
				// An empty file leaves fileContent null when it is handed to SetLines.
				m_TopElement.SetLines(fileContent, 0);

				try
				{
					ReadSetting(m_TopElement, ref m_TopLevel);
					readFileRet = true;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					readFileRet = false;
					ProjectData.ClearProjectError();
				}
			}

			return readFileRet;
		}

		/// <summary>
		/// Replaces the file with the serialized TopLevel, locked against other readers and writers
		/// while it is open, and returns false if any step throws; the file number is closed on
		/// both paths.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		public bool WriteFile()
		{
			bool writeFileRet = false;
			if (mWr)
			{
				int fNum = FileSystem.FreeFile();

				try
				{
					if (File.Exists(m_Filename))
						File.Delete(m_Filename);
					FileSystem.FileOpen(fNum, m_Filename, OpenMode.Binary, OpenAccess.Write, OpenShare.LockReadWrite, -1);
					// Only this top-level call gets the file number, and recursive calls pass -1,
					// so the whole assembled text is written once.
					m_Text = WriteSetting(m_Name, m_TopLevel, fNum);
					FileSystem.FileClose(new [] { fNum });
					writeFileRet = true;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					FileSystem.FileClose(new [] { fNum });
					ProjectData.ClearProjectError();
				}
			}
			return writeFileRet;
		}

		/// <summary>
		/// Writing needs a filename, a name and a TopLevel object. Reading also needs the file to
		/// exist, and a read-only file turns writing off. The non-short-circuit &amp; evaluates all
		/// three tests, which is harmless here.
		/// </summary>
		private void Check()
		{
			mRd = false;
			mWr = false;
			if (!string.IsNullOrEmpty(m_Filename) & !string.IsNullOrEmpty(m_Name) & m_TopLevel != null)
			{
				mWr = true;
				if (File.Exists(m_Filename))
				{
					mRd = true;
					if ((File.GetAttributes(m_Filename) & FileAttributes.ReadOnly) != 0)
						mWr = false;
				}
			}
		}



		public string Name
		{
			get
			{
				return m_Name;
			}
			set
			{
				m_Name = value;
				Check();
			}
		}

		public object TopLevel
		{
			get
			{
				return m_TopLevel;
			}
			set
			{
				m_TopLevel = value;
				Check();
			}
		}

		public string Filename
		{
			get
			{
				return m_Filename;
			}
			set
			{
				m_Filename = value;
				Check();
			}
		}

		/// <summary>
		/// Returns the text for one value, or null when the value's type produces no output. It
		/// recurses into class properties with ElementRank + 1, and MaxType sets the column where
		/// names start.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		private string WriteSetting(string Name, object Setting, int f = -1, int ElementRank = 0, int MaxType = 0)
		{
			string returnValue;
			string ValueString = null;
			string TypeString = null;

			string fileOutput = null;
			int k = 0;

			string indent;

			// Each nesting level adds four spaces, so rank 2 indents by 8.
			if (ElementRank != 0)
				indent = new string(' ', 4 * ElementRank);
			else
				indent = "";

			string nameString = Name;

			string typeName = Setting.GetType().FullName;
			bool isClass = Setting.GetType().IsClass;

			// String, String[] and Font are classes, but they are written as single values, not as
			// nested property blocks.
			if (isClass)
			{
				switch (Setting.GetType().Name)
				{
					case "String":
						typeName = "String";
						isClass = false;
						break;
					case "String[]":
						typeName = "String[]";
						isClass = false;
						break;
					case "Font":
						typeName = "System.Drawing.Font";
						isClass = false;
						break;
				}
			}

			if (isClass)
			{
				var propInfo = TypeDescriptor.GetProperties(Setting);
				fileOutput = indent + "[Class " + Setting.GetType().FullName + " \"" + Name + "\"]\r\n";

				foreach (PropertyDescriptor aProp in propInfo)
				{
					if (aProp.ShouldSerializeValue(Setting))
					{
						// k is the longest type name among serializable value-type or String-like
						// properties. Children get k + 7, so with Int32 and Boolean properties (k
						// = 7) names line up 14 columns past the indent.
						if (!aProp.PropertyType.IsClass | aProp.PropertyType.Name.StartsWith("String"))
						{
							if (aProp.PropertyType.Name.Length > k)
								k = aProp.PropertyType.Name.Length;
						}
					}
				}
				if ((Setting.GetType().IsArray))
				{
					foreach (object val in (Array)Setting)
					{
						// Array elements are named by reading each element's Name property through
						// late binding, so every element must have one.
						fileOutput += (WriteSetting(Conversions.ToString(NewLateBinding.LateGet(val, null, "Name", new object[] { }, null, null, null)), val, -1, ElementRank + 1, k + 7));
					}
				}
				else
                {
					foreach (PropertyDescriptor aProp in propInfo)
					{
						if (aProp.ShouldSerializeValue(Setting))
						{
							object val = aProp.GetValue(Setting);
							if ((val != null))
							{
								// Null property values are skipped, and a child that returns null
								// adds nothing to the concatenation.
								fileOutput += (WriteSetting(aProp.Name, val, -1, ElementRank + 1, k + 7));
							}
						}
					}
                    
				}

				fileOutput = fileOutput + indent + "[End Class]\r\n";
			}
			else
			{
				switch (typeName)
				{
					case "System.Drawing.Font":
					{
						Font font = (Font)Setting;
						ValueString = TypeDescriptor.GetConverter(font).ConvertToInvariantString(font);
						TypeString = "[" + Setting.GetType().Name + "]";
						break;
					}

					case "System.Int32":
					case "Integer":
					case "System.UInt16":
					{
						// Int32 and UInt16 both become an integer string, but the tag keeps the
						// runtime name, so UInt16 is written as "[UInt16]" and is read back
						// through the default converter branch.
						ValueString = Conversions.ToString(Conversions.ToInteger(Setting)) ?? "";
						TypeString = "[" + Setting.GetType().Name + "]";
						break;
					}

					// IntPtr leaves TypeString empty, so the property is left out of the output.
					case "System.IntPtr":
						break;

					case "System.Int16":
					{
						ValueString = Conversions.ToString(Conversions.ToShort(Setting)) ?? "";
						TypeString = "[Int16]";
						break;
					}

					case "System.Int64":
					case "Long":
					case "UInt32":
					{
						ValueString = Conversions.ToString(Conversions.ToLong(Setting)) ?? "";
						TypeString = "[Int64]";
						break;
					}

					case "System.Boolean":
					{
						if (Conversions.ToBoolean(Setting))
							ValueString = "True";
						else
							ValueString = "False";
						TypeString = "[Boolean]";
						break;
					}

					case "System.Double":
					case "Double":
					case "System.Single":
					case "Single":
					{
						// "R" with the invariant culture writes a decimal point in every culture,
						// which Conversion.Val parses back.
						ValueString = Conversions.ToDouble(Setting).ToString("R", CultureInfo.InvariantCulture);
						TypeString = "[" + Setting.GetType().Name + "]";
						break;
					}

					case "Date":
					{
						ValueString = Conversions.ToString(Conversions.ToDate(Setting)) ?? "";
						TypeString = "[" + Setting.GetType().Name + "]";
						break;
					}

					case "System.Array":
					{
						Debugger.Break();
						break;
					}

					case "System.DateTime":
					{
						var aDate = Conversions.ToDate(Setting);
						// Dates are stored as OLE Automation numbers, with a point whatever the
						// culture, and read back with DateTime.FromOADate.
						ValueString = aDate.ToOADate().ToString(CultureInfo.InvariantCulture);
						TypeString = "[" + Setting.GetType().Name + "]";
						break;
					}

					case "System.Byte":
					case "Byte":
					{
						byte aByte = Conversions.ToByte(Setting);
						// A byte of 255 is written as "&HFF"; ReadSetting's Conversion.Val reads
						// the &H prefix as hexadecimal.
						ValueString = "&H" + Conversion.Hex(aByte);
						TypeString = "[Byte]";
						break;
					}

					case "System.Char":
					case "Char":
					{
						char aChar = Conversions.ToChar(Setting);
						ValueString = "&H" + Conversion.Hex(aChar);
						TypeString = "[Char]";
						break;
					}

					case "String":
					{
						string theString;

						theString = Conversions.ToString(Setting);

						// The value is wrapped in quotes as it is, and GetField removes just the
						// first and last character on reading.
						ValueString = "\"" + theString + "\"";
						TypeString = "[String]";
						break;
					}

					case "String[]":
					{
						string[] theArray;

						theArray = (string[])Setting;
						int up;
						try
						{
							// A null array makes UBound throw, and an empty array has an upper
							// bound of -1; both cases leave TypeString empty, so nothing is
							// written.
							up = Information.UBound(theArray);
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							up = -1;
							ProjectData.ClearProjectError();
						}

						if (up == -1)
							break;

						ValueString = "";
						TypeString = "[String()]";

						int i, loopTo;
						for (i = 0, loopTo = up; i <= loopTo; i++)
						{
							// Each element goes on its own quoted line, four spaces deeper than
							// the property, so any array of two or more elements contains a line
							// break and is written as a TextBlock.
							ValueString = ValueString + indent + "    \"" + theArray[i] + "\"";
							if ((i < up))
								ValueString += "\r\n";
						}

						break;
					}

					default:
					{
						var convertObj = TypeDescriptor.GetConverter(Setting);

						// Any other type is written only if its TypeConverter converts both to and
						// from string; otherwise it is left out.
						if ((convertObj.CanConvertFrom(typeof(string)) & convertObj.CanConvertTo(typeof(string))))
						{
							TypeString = "[" + Setting.GetType().FullName + "]";
							ValueString = convertObj.ConvertToInvariantString(Setting);
						}

						break;
					}
				}
				if (!string.IsNullOrEmpty(TypeString))
				{
					// A multi-line value is wrapped in TextBlock markers, and its "[String()]" tag
					// is not written.
					if (ValueString.IndexOf("\r\n") != -1)
					{
						fileOutput = indent + "[TextBlock String \"" + nameString + "\"]\r\n";
						fileOutput += ValueString + "\r\n";
						fileOutput = fileOutput + indent + "[End TextBlock]\r\n";
					}
					else
					{
						// With MaxType 14, "[Int32]" (7 characters) gets 7 spaces and "[Boolean]"
						// gets 5; any result below 4 is raised to 4.
						int padding = MaxType - TypeString.Length;
						if (padding < 4)
							padding = 4;

						fileOutput = indent + TypeString + new string(' ', padding) + nameString + " ; " + ValueString + "\r\n";
					}
				}
			}

			if (!string.IsNullOrEmpty(fileOutput))
			{
				if (f != -1)
				{
					FileSystem.FilePut(f, fileOutput);
				}
				returnValue = fileOutput;
			}
			else
				returnValue = null;
			return returnValue;
		}

		/// <summary>
		/// Fills Setting from Source. Class objects are filled property by property, and scalars
		/// are looked up among Source.SubFields by Name. Setting becomes null when no matching
		/// field exists.
		/// </summary>
		private void ReadSetting(ConfigElement Source, ref object Setting, string Name = "")
		{
			// An empty or null Name falls back to the configured Name, which is the case for the
			// top-level call.
			if (Name == null || Name.Equals(""))
				Name = m_Name;

			if ((Setting != null) && Setting.GetType().IsClass && Setting.GetType().Name != "String" && Setting.GetType().Name != "String[]")
			{
				if (Setting.GetType().Name == "Font")
				{
					// A Font is rebuilt from Source.Value with the invariant converter, matching
					// how WriteSetting wrote it.
					Setting = TypeDescriptor.GetConverter(typeof(Font)).ConvertFromInvariantString(Source.Value);
					return;
				}

				var propInfo = TypeDescriptor.GetProperties(Setting);

				if ((Setting.GetType().IsArray))
				{
					// Array elements are matched to a sub-element whose Value equals the element's
					// full type name and whose Field equals its name property.
					foreach (object val in (Array)Setting)
					{
                        foreach (ConfigElement aCfg in Source.SubFields)
						{
							if ((aCfg.Value == val.GetType().FullName) & (aCfg.Field == Conversions.ToString(NewLateBinding.LateGet(val, null, "name", new object[] { }, null, null, null))))
							{
								object item = val;
								ReadSetting(aCfg, ref item, Conversions.ToString(NewLateBinding.LateGet(val, null, "Name", new object[] { }, null, null, null)));
								break;
							}
						}
					}
				}
				else
				{
					foreach (PropertyDescriptor aProp in propInfo)
					{
						if (aProp.ShouldSerializeValue(Setting))
						{
							// i starts past the end of SubFields, so value types and strings fall
							// through to the lookup by name inside Source itself.
							int i = Source.SubFields.Length;
							object aVal = null;

							i += 1;
							if (aProp.PropertyType.IsClass)
							{
								if (aProp.PropertyType.Name != "String" & aProp.PropertyType.Name != "String[]")
								{
									try
									{
										// A class property tries a fresh instance from its
										// converter first, and uses the current property value
										// when creation fails or returns null.
										aVal = TypeDescriptor.GetConverter(Type.GetType(aProp.PropertyType.FullName)).CreateInstance(null);
									}
									catch
									{
									}

									if ((aVal == null))
										aVal = aProp.GetValue(Setting);

									i = 0;
									foreach (ConfigElement aCfg in Source.SubFields)
									{
										// i becomes the index of the sub-element named after the
										// property, or SubFields.Length when there is none.
										if (aCfg.Field == aProp.Name)
											break;
										i += 1;
									}
								}
							}
							else
								aVal = aProp.GetValue(Setting);

							if (i >= Source.SubFields.Length)
								ReadSetting(Source, ref aVal, aProp.Name);
							else
								ReadSetting(Source.SubFields[i], ref aVal, aProp.Name);

							// A field missing from the file returns null, so the property keeps
							// its current value instead of being cleared.
							if ((aVal != null))
							{
								aProp.SetValue(Setting, aVal);
								aVal = null;
							}
						}
					}
				}
			}
			else
			{
				// This is the scalar path, which also covers a null Setting, because a String
				// property arrives here with aVal null.
				foreach (ConfigElement aCfg in Source.SubFields)
				{
					if ((aCfg.Field == Name))
					{
						switch (aCfg.Type)
						{
							case "String()":
							{
								// A single-line "String()" field gives a one-element array, and
								// the quotes are stripped here because GetField keeps them for
								// this type.
								Setting = new[] { aCfg.Value.Substring(1, aCfg.Value.Length - 2) };
								break;
							}

							case "TextBlock":
							{
								// A TextBlock becomes a string array with one entry per nested
								// line's Value.
								string[] arrString = null;
								int j = 0;

								foreach (ConfigElement line in aCfg.SubFields)
								{
									arrString = (string[])Utils.CopyArray(arrString, new string[j + 1]);
									arrString[j] = line.Value;
									j += 1;
								}

								Setting = arrString;
								break;
							}

							case "Boolean":
							case "System.Boolean":
							{
								Setting = Conversions.ToBoolean(aCfg.Value);
								break;
							}

							case "Int16":
							case "Short":
							case "System.Short":
							{
								// Conversion.Val reads the leading number and Math.Round uses
								// banker's rounding, so "2.5" gives 2 and "12abc" gives 12.
								Setting = (short)Math.Round(Conversion.Val(aCfg.Value));
								break;
							}

							case "Int32":
							case "Integer":
							case "System.Integer":
							{
								Setting = (int)Math.Round(Conversion.Val(aCfg.Value));
								break;
							}

							case "Int64":
							case "Long":
							case "System.Long":
							{
								Setting = (long)Math.Round(Conversion.Val(aCfg.Value));
								break;
							}

							case "Byte":
							case "System.Byte":
							{
								Setting = (byte)Math.Round(Conversion.Val(aCfg.Value));
								break;
							}

							case "Char":
							case "System.Char":
							{
								Setting = Strings.ChrW((int)Math.Round(Conversion.Val(aCfg.Value)));
								break;
							}

							case "System.Double":
							case "Double":
							{
								Setting = Conversion.Val(aCfg.Value);
								break;
							}

							case "System.Single":
							case "Single":
							{
								Setting = (float)Conversion.Val(aCfg.Value);
								break;
							}

							case "System.DateTime":
							case "DateTime":
							case "Date":
							{
								Setting = DateTime.FromOADate(Conversion.Val(aCfg.Value));
								break;
							}
                            case "String":
                            {
                                Setting = aCfg.Value;
                                break;
                            }
							default:
							{
								Type sType;

								// An unknown type name falls back to the current value's runtime
								// type. When Setting is null that call throws and is caught, sType
								// stays null and Setting stays null.
								sType = Type.GetType(aCfg.Type);

								if (sType == null)
								{
									try
									{
										sType = Setting.GetType();
									}
									catch (Exception ex)
									{
										ProjectData.SetProjectError(ex);
										ProjectData.ClearProjectError();
									}
								}

								if (sType != null)
								{
									var convertObj = TypeDescriptor.GetConverter(sType);
									Setting = convertObj.ConvertFromInvariantString(aCfg.Value);
								}

								break;
							}
						}

						return;
					}
				}

				// Reached only when no sub-element has a matching Field.
				Setting = null;
			}
		}
	}
}
