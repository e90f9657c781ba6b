/*
 * Connects the main window to MainModel: view events become model calls, and each model Changed
 * refreshes every control from the model's state. _viewEventsEnabled is cleared while a handler
 * calls the model, so the control updates caused by the model's Changed do not come back as new
 * edits. _selectionChangedEventEnabled does the same for selections the presenter sets itself, and
 * _modelEventsEnabled drops Changed while a refresh is pending. Copy and paste use a custom
 * clipboard format that carries the variables along with the RTF. The interface, transfer, type
 * and test dialogs get their own presenters over the same model.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TextLink_V3.Model;
using TextLink_V3.View;
using TextLink_V3.View.GuiElements;
using System.Windows.Forms;

namespace TextLink_V3.Presenters
{
    public class MainPresenter : Presenter<IView>
    {
        private bool _selectionChangedEventEnabled;
        private TiRichTextBox _rtb;
        private MainView _view;
        private MainModel _model;
        private InterfaceSelectionPresenter _interfaceSelectionPresenter;
        private TiTransferStatusPresenter _tiTransferStatusPresenter;
        private TypeSelectionPresenter _typeSelectionPresenter;
        private TaTestPresenter _taTestPresenter;
        private bool _viewEventsEnabled;
        private bool _modelEventsEnabled;

        /// <summary>
        /// Sends the RTF together with the selection, since the model keeps both.
        /// RtbSelectionChanged also calls this after adjusting a selection.
        /// </summary>
        public void RtbTextChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                _model.SetRtf(new RtbParameter(_rtb.Rtf, _rtb.SelectionStart, _rtb.SelectionLength));
                _viewEventsEnabled = true;
            }
        }

        public void RtbSelectionChanged(object sender, EventArgs e)
        {
            if (_selectionChangedEventEnabled)
            {
                _selectionChangedEventEnabled = false;

                // The model computes the allowed start and length from the RTF and the raw
                // selection. The Select below raises SelectionChanged again, which the cleared
                // flag drops.
                _model.AdjustSelection(_rtb.Rtf, _rtb.SelectionStart, _rtb.SelectionLength, out int start, out int length);
                _rtb.Select(start, length);
                RtbTextChanged(sender, e);

                _selectionChangedEventEnabled = true;
            }
        }

        /// <summary>
        /// Backspace and Delete next to a variable character remove the whole variable through the
        /// model instead of editing the text. Enter is blocked once the box has four lines.
        /// </summary>
        public void RtbKeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Back)
            {
                // Cleared so the temporary Select calls below do not reach the model through
                // RtbSelectionChanged.
                _selectionChangedEventEnabled = false;

                if(_rtb.SelectionStart > 0)
                {
                    int start = _rtb.SelectionStart;
                    int length = _rtb.SelectionLength;
                    // Looks at the character before the caret. With the caret at 5, index 4 is
                    // selected.
                    _rtb.Select(_rtb.SelectionStart - 1, 1);

                    if (MVariable.IsVarChar(_rtb.SelectedText[0]))
                    {
                        _model.RemoveVariable(MVariable.GetIndexForChar(_rtb.SelectedText[0]));
                        e.SuppressKeyPress = true;   // its character too, which would delete one more
                    }
                    else
                    {
                        // Not a variable: the old selection is restored, so the key's normal
                        // deletion acts on it.
                        _rtb.Select(start,  length);
                    }
                }
                _selectionChangedEventEnabled = true;
            }
            else if (e.KeyCode == Keys.Delete)
            {
                _selectionChangedEventEnabled = false;

                // At the end of the text there is no following character to check.
                if (_rtb.SelectionStart < _rtb.TextLength)
                {
                    int start = _rtb.SelectionStart;
                    int length = _rtb.SelectionLength;
                    _rtb.Select(_rtb.SelectionStart, 1);

                    if (MVariable.IsVarChar(_rtb.SelectedText[0]))
                    {
                        // The variable under the caret goes through the model instead of the box's
                        // own delete.
                        _model.RemoveVariable(MVariable.GetIndexForChar(_rtb.SelectedText[0]));
                        e.Handled = true;
                    }
                    else
                    {
                        _rtb.Select(start, length);
                    }
                }
                _selectionChangedEventEnabled = true;
            }
            else if (e.KeyCode == Keys.Enter || e.KeyCode == Keys.Return)
            {
                // Three lines still accept Enter, giving four; from four lines on, Enter is
                // swallowed.
                if (_rtb.Lines.Length >= 4)
                {
                    e.Handled = true;
                }
            }
        }

        //To set Clipboard
        private void RtbCopy(object sender, EventArgs e)
        {
            // The view passes the selection to copy in CopyPasteEventArgs.
            CopyPasteEventArgs evArgs = e as CopyPasteEventArgs;
            
            //Create  own Clipboard Data with variables
            ClipBoardData clipBoardData = _model.GetCopyDataObject(evArgs.Selection);
            DataObject dataObject = new DataObject();
            // autoConvert false offers the data only under the custom format.
            dataObject.SetData(ClipBoardData.Format.Name, false, clipBoardData);

            // Passing true keeps the data on the clipboard after the application exits.
            Clipboard.SetDataObject(dataObject, true);
        }

        //To get Clipboard
        private void RtbPaste(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                CopyPasteEventArgs evArgs = e as CopyPasteEventArgs;

                IDataObject dataObject = Clipboard.GetDataObject();
                // The custom format is tried first, so copies made in this program keep their
                // variables. Plain text comes next; other clipboard content is ignored.
                if (dataObject.GetDataPresent(ClipBoardData.Format.Name))
                {
                    // Create own paste method with variables
                    ClipBoardData clipBoardData = (ClipBoardData)dataObject.GetData(ClipBoardData.Format.Name);
                    _model.SetPasteDataObject(clipBoardData, evArgs.SelectionStart, evArgs.SelectionLength);
                }
                else if (dataObject.GetDataPresent(DataFormats.Text))
                {
                    String text = dataObject.GetData(DataFormats.Text).ToString();
                    _model.SetPasteDataObject(text, evArgs.SelectionStart, evArgs.SelectionLength);
                }
                _viewEventsEnabled = true;
            }
        }

        /// <summary>
        /// Subscribes to every view event, then sets all three flags to true, and only then builds
        /// the child presenters over the same model.
        /// </summary>
        public MainPresenter(MainModel model, MainView view) : base(view)
        {
            _view = view;
            _model = model;

            view.Load += OnViewLoad;
            view.UsedChanged += VariableUsedChanged;
            view.TypeChanged += VariableTypeChanged;
            view.LengthChanged += VariableLengthChanged;
            view.PostLengthChanged += VariablePostLengthChanged;
            view.OutputChanged += OutputChanged;
            view.XxlChanged += XxlChanged;
            view.ColorChanged += ColorChanged;
            view.PageNumberChanged += PageNumberChanged;

            view.RtbTextChanged += RtbTextChanged;
            view.RtbSelectionChanged += RtbSelectionChanged;
            view.RtbKeyDown += RtbKeyDown;
            view.RtbCopy += RtbCopy;
            view.RtbPaste += RtbPaste;
            // The box is cached for the Rtb handlers; other handlers fetch it from the view each
            // time.
            _rtb = view.GetTiRichTextBox();

            view.FileSave += SaveData;
            view.FileSaveAs += SaveAsData;
            view.FileLoad += LoadData;
            view.OpenInterfaceSettings += OpenInterfaceSettings;
            view.MasterResetTa125 += MasterResetTa125;
            view.ErasePagesTa125 += ErasePagesTa125;
            view.UpLoadPagesTa125 += UpLoadPagesTa125;
            view.SettingsTa125 += SettingsTa125;
            view.UpLoadSettingsTa125 += UpLoadSettingsTa125;
            view.TestTa125 += TestTa125;

            _model.Changed += ModelChanged;
            _viewEventsEnabled = true;
            _selectionChangedEventEnabled = true;
            _modelEventsEnabled = true;
            var previewPresenter = new PreviewPresenter(model, view.GetPreviewPanel());
            _interfaceSelectionPresenter = new InterfaceSelectionPresenter(model, new InterfaceSelection());
            _tiTransferStatusPresenter = new TiTransferStatusPresenter(model, new TiTransferStatusView());
            _typeSelectionPresenter = new TypeSelectionPresenter(model, new TypeSelectionView());
            _taTestPresenter = new TaTestPresenter(model, new TaTestView());
        }

        protected override void OnViewLoad(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                
                // The same type names go into all eight combo boxes, one per variable slot.
                List<string> variableTypeList = MVariable.GetTypeDict().Values.ToList();

                for (int listNumber = 0; listNumber < 8; listNumber++)
                {
                    _view.SetTypeComboBox(listNumber, variableTypeList);
                }
                _model.ActivePageNumber = 1;

                _viewEventsEnabled = true;
            }
        }

        private void VariableUsedChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                GuiVariable actVar = sender as GuiVariable;

                // Checking a variable inserts it at the current caret or selection; unchecking
                // removes it.
                if (actVar.Used) { _model.InsertVariable(actVar.Number, _view.GetTiRichTextBox().SelectionStart, _view.GetTiRichTextBox().SelectionLength); }
                else { _model.RemoveVariable(actVar.Number); }
                _viewEventsEnabled = true;
            }
        }

        private void VariableTypeChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                GuiVariable actVar = sender as GuiVariable;
                _model.SetVariableType(actVar.Number, actVar.Type);
                _viewEventsEnabled = true;
            }
        }

        private void VariableLengthChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                GuiVariable actVar = sender as GuiVariable;
                _model.SetVariableLength(actVar.Number, actVar.Length);
                _viewEventsEnabled = true;
            }
        }

        private void VariablePostLengthChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                GuiVariable actVar = sender as GuiVariable;
                _model.SetVariablePostLength(actVar.Number, actVar.PostLength);
                _viewEventsEnabled = true;
            }
        }

        private void OutputChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                _model.SetOutput(_view.IsOutputOn());
                _viewEventsEnabled = true;
            }
        }

        private void XxlChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                _model.SetXxl(_view.IsXxlOn());
                _viewEventsEnabled = true;
            }
        }

        private void ColorChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                // The model records the color for the selected range, and the box's selection is
                // colored directly as well.
                _model.SetColor(_view.GetColor(), _view.GetTiRichTextBox().SelectionStart, _view.GetTiRichTextBox().SelectionLength);
                _view.GetTiRichTextBox().SelectionColor = _view.GetColor();
                _viewEventsEnabled = true;
            }
        }

        private void PageNumberChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                _model.ActivePageNumber = _view.getPageNumber();
                _viewEventsEnabled = true;
            }
        }

        private void SaveData(object sender, EventArgs e)
        {
            // Writes to the path set earlier; the Save menu is enabled only once that path is
            // non-empty.
            _model.SaveData();
        }
        
        private void SaveAsData(object sender, EventArgs e)
        {
            using (SaveFileDialog saveFileDialog = new SaveFileDialog())
            {
                saveFileDialog.Filter = "xml files (*.xml)|*.xml";
                saveFileDialog.RestoreDirectory = true;

                if (saveFileDialog.ShowDialog() == DialogResult.OK)
                {
                    // The path is set first, so this save and later plain saves go to the chosen
                    // file.
                    _model.SetFilePath(saveFileDialog.FileName);
                    _model.SaveData();
                }
            }
        }

        private void LoadData(object sender, EventArgs e)
        {
            // Kept off across the dialog and the load, so control updates triggered by the loaded
            // data do not write back into the model.
            _viewEventsEnabled = false;
            using (OpenFileDialog openFileDialog = new OpenFileDialog())
            {
                openFileDialog.Filter = "xml files (*.xml)|*.xml";
                openFileDialog.RestoreDirectory = true;

                if (openFileDialog.ShowDialog() == DialogResult.OK)
                {
                    _model.SetFilePath(openFileDialog.FileName);
                    _model.LoadData();
                }
            }
            _viewEventsEnabled = true;
        }

        private void OpenInterfaceSettings(object sender, EventArgs e)
        {
            _interfaceSelectionPresenter.Show();
        }

        private void MasterResetTa125(object sender, EventArgs e)
        {
            _model.TiInterface.MasterResetTa125();
        }

        private void ErasePagesTa125(object sender, EventArgs e)
        {
            // true runs an erase of all pages, false an upload of the used pages.
            _tiTransferStatusPresenter.Show(true);
        }

        private void UpLoadPagesTa125(object sender, EventArgs e)
        {
            _tiTransferStatusPresenter.Show(false);
        }

        private void SettingsTa125(object sender, EventArgs e)
        {
            _typeSelectionPresenter.Show();
        }

        private void UpLoadSettingsTa125(object sender, EventArgs e)
        {
            // Builds the settings string from the model's current TI parameters and sends it as
            // one write. A failed write is reported through the interface's Error event, not
            // returned here.
            var settingsString = EscGenerator.getSettingsEscString(_model.GetTiParameter());

            _model.TiInterface.WriteNormalMode(settingsString);
            MessageBox.Show("Stored new settings in TA125", "Upload settings", MessageBoxButtons.OK);
        }

        private void TestTa125(object sender, EventArgs e)
        {
            _taTestPresenter.Show();
        }

        public void ModelChanged(object sender, EventArgs e)
        {
            if (_modelEventsEnabled)
            {
                _modelEventsEnabled = false;
                // _modelEventsEnabled is reset inside the delegate. When it is posted with
                // BeginInvoke, Changed events that arrive before it runs are dropped, and the
                // refresh reads the model state at the moment it runs.
                UpdateWithoutWaiting(_view, () => {
                    for (int number = 0; number < 8; number++)
                    {
                        _view.SetType(number, _model.GetVariableType(number));

                        _view.SetLengthMin(number, _model.GetVariableMinLength(number));
                        _view.SetLengthMax(number, _model.GetVariableMaxLength(number));
                        _view.SetLength(number, _model.GetVariableLength(number));
                        _view.SetPostLengthMin(number, _model.GetVariableMinPostLength(number));
                        _view.SetPostLengthMax(number, _model.GetVariableMaxPostLength(number));
                        _view.SetPostLength(number, _model.GetVariablePostLength(number));

                        _view.SetPostLengthEnabled(number, _model.IsVariablePostLengthUsed(number));

                        _view.Used(number, _model.IsVariableUsed(number));
                    }                   

                    _view.SetOutput(_model.IsOutputOn());
                    _view.SetXxl(_model.IsXxl());
                    _view.SetColorButton(_model.GetSelectedColor());

                    RtbParameter rtbPara = _model.GetRtf();
                    // Replacing the RTF raises the box's text-changed event. If no handler has
                    // cleared _viewEventsEnabled, the RTF goes back to the model, whose next
                    // Changed is dropped because _modelEventsEnabled is still false here.
                    _view.GetTiRichTextBox().Rtf = rtbPara.Rtf;
                    _view.GetTiRichTextBox().Select(rtbPara.SelectionStart, rtbPara.SelectionLength);

                    // Save needs a known file path; SaveAs sets one.
                    _view.SaveMenuEnable(_model.GetFilePath() != "");
                    _view.SetAskAtClose(_model.DataModifiedAfterLastSave());

                    // Online menus follow the interface's connection state each time the model
                    // changes.
                    _view.SetEnableOnlineMenues(_model.TiInterface.IsConnected);
                    _view.SetStatustext(_model.TiInterface.GetInterfaceStatus());
                    _modelEventsEnabled = true;
                });
            }
        }

    }
}
