/*
 * Turns a page and the device settings into escape strings of the form ESC "[", numeric arguments
 * and a command letter. PageToEsc loads the page's RTF into a throwaway RichTextBox and walks its
 * text one char at a time. On that pass it turns text colours into attribute codes and each
 * variable placeholder into a single variable command. The get* helpers each build one command,
 * and getSettingsEscString strings the setting commands together for the chosen device type. No
 * state is kept between calls.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace TextLink_V3.Model
{
	internal static class EscGenerator
	{
		public static string PageToEsc(Page page)
		{
			// The control is only used to read the text and per-char colour out of the RTF, and it
			// is disposed when the method returns.
			using (RichTextBox output = new RichTextBox())
			{
				output.Rtf = page.Rtf;

				// Every page begins by clearing the screen and homing the cursor.
				string result = getClearScreen() + getCursorHome();

				if (page.OutputOn)
				{
					result += "\x1B[1X";    // activate UART output
				}

				// Xxl selects the bold attribute for the whole page; otherwise an empty attribute
				// list is sent.
				if (page.Xxl)
				{
					result = result + "\x1B[" + 1 + "m";    // bold
				}
				else
				{
					result = result + "\x1B[" + "m";    // normal
				}

				// Starting from black means black text at the very start writes no attribute code.
				Color lastColor = Color.Black;
				MVariable lastVar = null;
				int lineCharCount = 0;
				for (int i = 0; i < output.Text.Length; i++)
				{
					output.Select(i, 1);
					// Array.Find yields default(Color) for any other colour; that differs from
					// lastColor but matches no branch below, so nothing is written and lastColor
					// is kept.
					Color currentColor = Array.Find(new[] { Color.Black, Color.Blue, Color.Red }, c => c.ToArgb() == output.SelectionColor.ToArgb());

					if (currentColor != lastColor)
					{
						if (currentColor == Color.Black)
						{
							result += "\x1B[" + 25 + "m";       // kein Blinken
							lastColor = currentColor;
						}
						else if (currentColor == Color.Blue)
						{
							result += "\x1B[" + 5 + "m";        // Blinken
							lastColor = currentColor;
						}
						else if (currentColor == Color.Red)
						{
							result += "\x1B[" + 6 + "m";        // invers
							lastColor = currentColor;
						}
					}

					char currentChar = output.Text[i];

					// is a variable
					if (MVariable.IsVarChar(currentChar))
					{
						// A placeholder is a run of identical variable chars; its first char
						// writes ESC[slot+1;Length;PostLength;typeV. For example, slot 2 with
						// Length 5, PostLength 2 and type value 1 gives "\x1B[3;5;2;1V". A char of
						// the same MVariable object as the last one written emits nothing and is
						// not counted.
						if (lastVar != page.VariableSet[MVariable.GetIndexForChar(currentChar)])
						{
							lastVar = page.VariableSet[MVariable.GetIndexForChar(currentChar)];
							result += "\x1B[";
							result += (MVariable.GetIndexForChar(currentChar) + 1).ToString();
							result = result + ";" + lastVar.Length.ToString();
							result = result + ";" + lastVar.PostLength.ToString();
							result = result + ";" + ((int)lastVar.Type).ToString();
							result += "V";
							// Together with the loop's own i++, the next char read is the one
							// right after the placeholder: with Length 5 the walk goes from index
							// 10 to 15.
							i += lastVar.Length - 1;
							// The placeholder counts its full Length towards the line width.
							lineCharCount += lastVar.Length;
						}
					}
					// is a new line
					else if (currentChar == '\n')
					{
						// A line with 40 or more counted chars gets no line break written;
						// ValidateText in ModelRtbFunctions cuts lines to 40 chars.
						if (lineCharCount < 40)
						{
							result += "\n\r";
						}
						// The counter restarts on every newline, whether or not a break was
						// written.
						lineCharCount = 0;
					}
					// is a normal char
					else
					{
						result += currentChar.ToString();
						lineCharCount++;
					}
				}
				return result;
			}
		}

		/// <summary>
		/// Storing an empty text under a page number erases that page.
		/// </summary>
		public static string getErasePageCmd(int number)
		{
			return getStoreText(number, "");
		}

		public static string getCursorHome()
		{
			return "\x1b[H";
		}

		public static string getClearScreen()
		{
			return "\x1b[2J";
		}

		public static string getStoreText(int number, string text)
		{
			// The text is framed by STX and ETX; for example, page 3 with "Hi" gives ESC "[3t",
			// STX, "Hi", ETX.
			return "\x1B[" + number.ToString() + "t" + '\x02' + text + '\x03';
		}

		public static string getMasterReset()
		{
			return "\x1B[" + "22" + "l";
		}

		public static string getSetLanguage(string language)
		{
			// The setting commands share the form ESC[parameter;valueh, using parameter numbers 0
			// to 21. Here the value comes from the combo box helper's stringToTiValue mapping.
			return "\x1B[" + "0" + ";" + View.GuiElements.ComboBoxSprache.stringToTiValue(language) + "h";
		}

		public static string getSetBaudrate(string baud)
		{
			return "\x1B[" + "1" + ";" + View.GuiElements.ComboBoxBaud.stringToTiValue(baud) + "h";
		}

		public static string getSetParity(string parity)
		{
			return "\x1B[" + "2" + ";" + View.GuiElements.ComboBoxParity.stringToTiValue(parity) + "h";
		}

		public static string getSetDatenBits(int bits)
		{
			string val;
			// Only 7 maps to 0; any other count sends 1.
			if (bits == 7) val = "0"; else val = "1";
			return "\x1B[" + "3" + ";" + val + "h";
		}

		public static string getSetStopBits(int bits)
		{
			string val;
			// Only 1 maps to 0; any other count sends 1.
			if (bits == 1) val = "0"; else val = "1";
			return "\x1B[" + "4" + ";" + val + "h";
		}

		public static string getSetProtocol(string protocol)
		{
			return "\x1B[" + "5" + ";" + View.GuiElements.ComboBoxProtocol.stringToTiValue(protocol) + "h";
		}

		public static string getSetAnswer(string answer)
		{
			return "\x1B[" + "6" + ";" + View.GuiElements.ComboBoxProtocol.stringToTiValue(answer) + "h";
		}

		public static string getSetSkip1(int skip)
		{
			return "\x1B[" + "7" + ";" + skip + "h";
		}

		public static string getSetAddressLength(int len)
		{
			return "\x1B[" + "8" + ";" + len + "h";
		}

		public static string getSetAddress(int address)
		{
			return "\x1B[" + "9" + ";" + address + "h";
		}

		public static string getSetWatchdog(int time)
		{
			return "\x1B[10;" + time + "h";
		}

		public static string getSetStartDelimiter(int sd)
		{
			return "\x1B[11;" + sd + "h";
		}

		public static string getSetEndDelimiter(int ed)
		{
			return "\x1B[12;" + ed + "h";
		}

		public static string getSetStringTerminator(int st)
		{
			return "\x1B[13;" + st + "h";
		}

		public static string getSetDataLength(int len)
		{
			return "\x1B[14;" + len + "h";
		}

		public static string getSetSkip2(int skip)
		{
			return "\x1B[15;" + skip + "h";
		}

		public static string getSetIp(System.Net.IPAddress ip)
		{
			byte[] tmp = ip.GetAddressBytes();
			return "\x1B[16;" + tmp[0] + ";" + tmp[1] + ";" + tmp[2] + ";" + tmp[3] + "h";
		}

		public static string getSetGateway(System.Net.IPAddress ip)
		{
			byte[] tmp = ip.GetAddressBytes();
			return "\x1B[17;" + tmp[0] + ";" + tmp[1] + ";" + tmp[2] + ";" + tmp[3] + "h";
		}

		public static string getSetNetmask(System.Net.IPAddress ip)
		{
			byte[] tmp = ip.GetAddressBytes();
			return "\x1B[18;" + tmp[0] + ";" + tmp[1] + ";" + tmp[2] + ";" + tmp[3] + "h";
		}

		public static string getSetPort(int port)
		{
			return "\x1B[19;" + port + "h";
		}

		public static string getSetDhcp(bool dhcp)
		{
			return "\x1B[20;" + (dhcp ? 1 : 0) + "h";
		}

		public static string getSetDinLogic(int dinNc)
		{
			return "\x1B[21;" + dinNc + "h";
		}


		public static string getRecallPage(int pageNumber)
		{
			// Capital T recalls a stored page, whereas lowercase t in getStoreText stores one.
			return "\x1b[" + pageNumber.ToString() + "T";
		}

		/// <summary>
		/// Language is always sent first, and the device type then picks which parameters follow,
		/// in the order written. A DeviceType outside 0 to 4 yields the language command alone.
		/// </summary>
		public static string getSettingsEscString(TiParameter value)
		{
			string tmp = "";

			tmp += EscGenerator.getSetLanguage(value.Language);

			switch (value.DeviceType)
			{
				case 0:
					tmp += EscGenerator.getSetBaudrate(value.Baud);                // 1
					tmp += EscGenerator.getSetParity(value.Parity);                // 2
					tmp += EscGenerator.getSetDatenBits(value.Bits);               // 3
					tmp += EscGenerator.getSetStopBits(value.StopBits);            // 4
					tmp += EscGenerator.getSetProtocol(value.Protocol);            // 5
					tmp += EscGenerator.getSetAnswer(value.Answer);                // 6
					tmp += EscGenerator.getSetSkip1(value.Skip1);                  // 7
					tmp += EscGenerator.getSetAddressLength(value.DeviceAddressLength);   // 8
					tmp += EscGenerator.getSetAddress(value.DeviceAddress);               // 9
					tmp += EscGenerator.getSetWatchdog(value.WatchdogTime);               // 10
					tmp += EscGenerator.getSetStartDelimiter(value.StartDelimiter);       // 11
					tmp += EscGenerator.getSetEndDelimiter(value.EndDelimiter);           // 12
					tmp += EscGenerator.getSetStringTerminator(value.StringTerminator);   // 13
					tmp += EscGenerator.getSetDataLength(value.DataLength);               // 14
					tmp += EscGenerator.getSetSkip2(value.Skip2);                         // 15
					break;
				case 1:
					tmp += EscGenerator.getSetBaudrate(value.Baud);                       // 1
					tmp += EscGenerator.getSetParity(value.Parity);                       // 2
					tmp += EscGenerator.getSetWatchdog(value.WatchdogTime);               // 10
					tmp += EscGenerator.getSetAddress(value.DeviceAddressRtu);            // 9
					tmp += EscGenerator.getSetDinLogic(value.DInNo);                      // 21
					break;
				case 2:
					tmp += EscGenerator.getSetAddress(value.DeviceAddressDp);             // 9
					tmp += EscGenerator.getSetDinLogic(value.DInNo);                      // 21
					break;
				case 3:
					tmp += EscGenerator.getSetIp(value.Ip);                               // 16
					tmp += EscGenerator.getSetGateway(value.Gateway);                     // 17
					tmp += EscGenerator.getSetNetmask(value.Netmask);                     // 18
					tmp += EscGenerator.getSetPort(value.Port);                           // 19
					tmp += EscGenerator.getSetDhcp(value.UseDhcp);                        // 20
					tmp += EscGenerator.getSetDinLogic(value.DInNo);                      // 21
					break;
				case 4:
					tmp += EscGenerator.getSetDinLogic(value.DInNo);                      // 21
					break;
			}
			return tmp;
		}
	}
}
