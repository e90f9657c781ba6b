/*
 * Keeps the configuration of 256 pages and device settings, and serves the view through methods
 * that act on the page at ActivePageNumber. Each editing method changes that page and passes its
 * RTF through ModelRtbFunctions.ValidateText, which calls back here for the page's variable
 * settings. The method then calls ChangedEvent. ChangedEvent rebuilds the page's escape string
 * and, while connected, queues it for a background task that writes only the newest one to the
 * device. It then raises Changed for the view.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using TextLink_V3.Presenters;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Drawing;

namespace TextLink_V3.Model
{
	public class MainModel
	{
		private string _filePath = "";
		private SaveableConfig _config;
		private ModelRtbFunctions _mRtb;
		private TiInterfaceModel _tiInterface;

		// Queue for the TI-Data.
		private ConcurrentQueue<string> _escQueue = new ConcurrentQueue<string>();

		private int _activePageNumber;
		/// <summary>
		/// Read through the page array on every use, so once LoadData has replaced the array the
		/// active page comes from the loaded data.
		/// </summary>
		private Page ActivePage { get { return _config.page[ActivePageNumber]; } }
		/// <summary>
		/// Read and written only under the lock on _escQueue; true while a send task is running.
		/// </summary>
		bool _busy;

		/// <summary>
		/// The escape string last queued for sending; an equal string is not queued again.
		/// </summary>
		private string _LastEscSequence;

		public event EventHandler Changed;   // view subscribes

		public int ActivePageNumber
		{
			get { return _activePageNumber; }
			set
			{
				if (_activePageNumber != value)
				{
					_activePageNumber = value;
					ChangedEvent();
				}
			}
		}

		public MainModel()
		{
			_config = new SaveableConfig();
			// The field already holds 0, so the setter raises no event here. An event at this
			// point would reach ChangedEvent before _tiInterface exists.
			ActivePageNumber = 0;
			_LastEscSequence = "";

			_mRtb = new ModelRtbFunctions(this);

			_tiInterface = new TiInterfaceModel();
			// A change in connection state runs ChangedEvent, so after connecting, the active page
			// is sent if it differs from the string queued last.
			_tiInterface.Changed += InterfaceStatusChanged;
		}

		private void InterfaceStatusChanged(object sender, EventArgs e)
		{
			ChangedEvent();
		}

		public void InsertVariable(int number, int selectionStart, int selectionLength)
		{
			// Marked used before validating; otherwise validation would delete the new placeholder
			// as belonging to an unused variable.
			ActivePage.VariableSet[number].Used = true;

			using (RichTextBox rtb = new RichTextBox())
			{
				rtb.Rtf = ActivePage.Rtf;
				rtb.Select(selectionStart, selectionLength);
				rtb.SelectedText = ActivePage.VariableSet[number].GetEditView(number);

				ActivePage.Rtf = _mRtb.ValidateText(rtb.Rtf);
				// The cursor goes right after the placeholder: a 5-char variable inserted at 12
				// leaves it at 17.
				ActivePage.SelectionStart = selectionStart + ActivePage.VariableSet[number].Length;
				ActivePage.SelectionLength = 0;
				ChangedEvent();
			}
		}

		public void RemoveVariable(int number)
		{
			if (ActivePage.VariableSet[number].Used)
			{
				ActivePage.VariableSet[number].Used = false;
				using (RichTextBox rtb = new RichTextBox())
				{
					rtb.Rtf = ActivePage.Rtf;
					// Only the placeholder's position is read here. ValidateText below deletes the
					// placeholder now that Used is false. For a placeholder at 10 with length 5, a
					// cursor at 18 moves to 13 and one at 12 moves to 10.
					TempVar tmpVar = new TempVar(rtb, MVariable.GetCharForIndex(number));
					if (ActivePage.SelectionStart > tmpVar.Start)   // a cursor behind the variable moves back with the text
						ActivePage.SelectionStart = Math.Max(tmpVar.Start, ActivePage.SelectionStart - tmpVar.Length);
				}
				ActivePage.Rtf = _mRtb.ValidateText(ActivePage.Rtf);
				ChangedEvent();
			}
		}

		public void RemoveVariableWithoutEvent(int number)
		{
			// Validates nothing and raises no event; removeUselessVariables calls it in the middle
			// of validation.
			ActivePage.VariableSet[number].Used = false;
		}

		public void SetVariableType(int number, MVariable.VarType type)
		{
			if (ActivePage.VariableSet[number].Type != type)
			{
				ActivePage.VariableSet[number].Type = type;
				// Validation rewrites each placeholder from the variable's current edit view, so
				// the new type shows in the text.
				ActivePage.Rtf = _mRtb.ValidateText(ActivePage.Rtf);
				ChangedEvent();
			}
		}

		public void SetVariableType(int number, string type)
		{
			if (ActivePage.VariableSet[number].Type != MVariable.String2Type(type))
			{
				ActivePage.VariableSet[number].Type = MVariable.String2Type(type);
				ActivePage.Rtf = _mRtb.ValidateText(ActivePage.Rtf);
				ChangedEvent();
			}
		}

		public void SetVariableLength(int number, int length)
		{
			if (ActivePage.VariableSet[number].Length != length)
			{
				ActivePage.VariableSet[number].Length = length;
				// The same rewrite resizes the placeholder to the new length.
				ActivePage.Rtf = _mRtb.ValidateText(ActivePage.Rtf);
				ChangedEvent();
			}
		}

		public void SetVariablePostLength(int number, int postLength)
		{
			if (ActivePage.VariableSet[number].PostLength != postLength)
			{
				ActivePage.VariableSet[number].PostLength = postLength;
				ActivePage.Rtf = _mRtb.ValidateText(ActivePage.Rtf);
				ChangedEvent();
			}
		}

		public void SetOutput(bool value)
		{
			if (ActivePage.OutputOn != value)
			{
				ActivePage.OutputOn = value;
				ChangedEvent();
			}
		}

		public void SetXxl(bool value)
		{
			if (ActivePage.Xxl != value)
			{
				ActivePage.Xxl = value;
				// ValidateText keeps 1 line for Xxl pages and 4 otherwise, so the text is cut
				// again.
				ActivePage.Rtf = _mRtb.ValidateText(ActivePage.Rtf);
				ChangedEvent();
			}
		}

		public void SetRtf(RtbParameter parameter)
		{
			// An unchanged text and selection raises no event.
			if (ActivePage.Rtf != parameter.Rtf
				|| ActivePage.SelectionStart != parameter.SelectionStart
				|| ActivePage.SelectionLength != parameter.SelectionLength
				)
			{
				ActivePage.Rtf = _mRtb.ValidateText(parameter.Rtf);
				ActivePage.SelectionStart = parameter.SelectionStart;
				ActivePage.SelectionLength = parameter.SelectionLength;
				ChangedEvent();
			}
		}

		public void SetColor(Color color, int selectionStart, int selectionLength)
		{
			// The colour is stored even when the selection is empty.
			ActivePage.SelectedColor = color;

			using (RichTextBox rtb = new RichTextBox())
			{
				rtb.Rtf = ActivePage.Rtf;
				rtb.Select(selectionStart, selectionLength);
				rtb.SelectionColor = color;

				ActivePage.Rtf = _mRtb.ValidateText(rtb.Rtf);
				ChangedEvent();
			}
		}

		public void SetFilePath(string path)
		{
			_filePath = path;
			ChangedEvent();
		}

		public string GetFilePath()
		{
			return _filePath;
		}

		public bool IsVariableUsed(int number)
		{
			return ActivePage.VariableSet[number].Used;
		}

		public string GetVariableEditView(int number)
		{
			return ActivePage.VariableSet[number].GetEditView(number);
		}

		public string GetVariableType(int number)
		{
			return MVariable.ToString(ActivePage.VariableSet[number].Type);
		}

		public int GetVariableLength(int number)
		{
			return ActivePage.VariableSet[number].Length;
		}

		public int GetVariableMinLength(int number)
		{
			return ActivePage.VariableSet[number].MinLength;
		}

		public int GetVariableMaxLength(int number)
		{
			return ActivePage.VariableSet[number].MaxLength;
		}

		public int GetVariablePostLength(int number)
		{
			return ActivePage.VariableSet[number].PostLength;
		}

		public int GetVariableMinPostLength(int number)
		{
			return ActivePage.VariableSet[number].MinPostLength;
		}

		public int GetVariableMaxPostLength(int number)
		{
			return ActivePage.VariableSet[number].MaxPostLength;
		}

		public bool IsVariablePostLengthUsed(int number)
		{
			return ActivePage.VariableSet[number].PostLengthUsed;
		}

		public bool IsOutputOn()
		{
			return ActivePage.OutputOn;
		}

		public bool IsXxl()
		{
			return ActivePage.Xxl;
		}

		public RtbParameter GetRtf()
		{
			return new RtbParameter(ActivePage.Rtf, ActivePage.SelectionStart, ActivePage.SelectionLength);
		}

		public string GetEscSequence()
		{
			return EscGenerator.PageToEsc(ActivePage);
		}

		public Color GetSelectedColor()
		{
			return ActivePage.SelectedColor;
		}

		public bool DataModifiedAfterLastSave()
		{
			return _config.DataChanged();
		}

		public void AdjustSelection(string rtf, int selectionStart, int selectionLength, out int newStart, out int newLength)
		{
			_mRtb.AdjustSelection(rtf, selectionStart, selectionLength, out newStart, out newLength);
		}

		public ClipBoardData GetCopyDataObject(string selection)
		{
			return new ClipBoardData(ModelRtbFunctions.RepairRtf(selection), ActivePage.VariableSet);
		}

		public void SetPasteDataObject(string text, int selectionStart, int selectionLength)
		{
			using (RichTextBox rtb = new RichTextBox())
			{
				rtb.Rtf = ActivePage.Rtf;
				rtb.Select(selectionStart, selectionLength);
				rtb.SelectedText = text;

				// SetRtf validates the result and places the cursor right after the inserted text.
				SetRtf(new RtbParameter(rtb.Rtf, selectionStart + text.Length, 0));
			}
		}

		public void SetPasteDataObject(ClipBoardData data, int selectionStart, int selectionLength)
		{
			using (RichTextBox rtb = new RichTextBox())
			{
				rtb.Rtf = data.rtf;
				// Look for the contained variables in the clipboard text.
				for (int i = 0; i < 8; i++)
				{
					// Each variable found in the clipboard RTF takes over the clipboard's settings
					// in the same slot of the active page, replacing what that slot held.
					TempVar tmpVar = new TempVar(rtb, MVariable.GetCharForIndex(i));
					if (tmpVar.Start != -1)
					{
						ActivePage.VariableSet[i] = data.var[i];
					}
				}

				// The control is reloaded with the page so the clipboard RTF can replace the
				// selection.
				rtb.Rtf = ActivePage.Rtf;
				int old_length = rtb.TextLength;
				rtb.Select(selectionStart, selectionLength);
				rtb.SelectedRtf = data.rtf;
				int new_length = rtb.TextLength;

				// The cursor moves by how much the text grew; with an empty selection it lands
				// right after the pasted text.
				SetRtf(new RtbParameter(rtb.Rtf, selectionStart + new_length - old_length, 0));
			}
		}

		public void SaveData()
		{
			_config.Save(_filePath);
			ChangedEvent();   // the view asks at close only while the data differs from the file
		}

		public void LoadData()
		{
			_config.Load(_filePath);
			ChangedEvent();
		}

		public Dictionary<int, string> getUsedPages()
		{
			Dictionary<int, string> result = new Dictionary<int, string>();
			// Page 0 is left out. The result maps each other page number with non-empty RTF to its
			// escape string.
			for (int i = 1; i <= 255; i++)
			{
				if (_config.page[i].Rtf != "")
				{
					result.Add(i, EscGenerator.PageToEsc(_config.page[i]));
				}
			}
			return result;
		}

		public TiInterfaceModel TiInterface { get { return _tiInterface; } }

		// notify event handler
		private void ChangedEvent()
		{
			// Rebuilt on every change so it can be compared with the string queued last.
			string newEscSequence = GetEscSequence();
			// While disconnected nothing is queued and _LastEscSequence stays as it was.
			if (_tiInterface.IsConnected && _LastEscSequence != newEscSequence)
			{
				_escQueue.Enqueue(newEscSequence);
				_LastEscSequence = newEscSequence;

				// one worker at a time: taken and given back under the lock, so a change queued as it ends starts the next
				bool start;
				lock (_escQueue) { start = !_busy; _busy = true; }
				if (start)
				{
					Task.Run(() =>
					{
						string message;
						bool more;
						do
						{
							string lastEscSequence = null;
							// Drains the whole queue and keeps only the newest string, so versions
							// queued during a slow write are dropped.
							while (_escQueue.TryDequeue(out message))
							{
								lastEscSequence = message;
							}
							if (lastEscSequence != null)
							{
								// The write runs on a thread-pool thread, not on the caller's
								// thread.
								_tiInterface.WriteNormalMode(lastEscSequence);
							}
							lock (_escQueue) { _busy = more = _escQueue.Count > 0; }
						}
						while (more);
					});
				}
			}
			// Raised on every call, also when nothing was queued.
			Changed?.Invoke(this, new EventArgs());
		}

		public int GetDeviceType()
		{
			return _config.settings.DeviceType;
		}

		public void SetDeviceType(int value)
		{
			// The device type decides which parameters getSettingsEscString sends.
			_config.settings.DeviceType = value;
			ChangedEvent();
		}

		public TiParameter GetTiParameter()
		{
			return _config.settings;
		}

		public void SetTiParameter(TiParameter value)
		{
			_config.settings = value;
			ChangedEvent();
		}
	}
}
