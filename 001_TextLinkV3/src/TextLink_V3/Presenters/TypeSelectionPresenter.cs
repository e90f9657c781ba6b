/*
 * Runs the device type dialog, then the settings form for the chosen type. Show fills in the
 * stored type and, if a connected device reported a readable type, that type too. OkClick stores
 * the choice in the model before closing, so the switch reads the newly chosen type. Each of the
 * types 0 to 4 opens its own form over the current TI parameters, which are stored only when that
 * form returns OK.
 */
using System;
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.View;

namespace TextLink_V3.Presenters
{
    public class TypeSelectionPresenter : Presenter<IView>
    {
        private MainModel _model;
        private TypeSelectionView _view;
        private bool _viewEventsEnabled;
        private bool _modelEventsEnabled;

        public void Show()
        {
            _modelEventsEnabled = true;
            _view.SetTI125Type(_model.GetDeviceType());
            // -1 means the product code gave no readable type, so the connected type is left
            // unset.
            if (_model.TiInterface.IsConnected && _model.TiInterface.GetConnectedType() != -1)
            {
                _view.SetTypeOfConnectedTi(_model.TiInterface.GetConnectedType());
            }

            _view.ShowDialog();

            if (_view.DialogResult == DialogResult.OK)
            {
                SettingsBase settings;
                switch (_model.GetDeviceType())
                {
                    case 0:
                        settings = new SettingsSerial(_model.GetTiParameter());
                        break;
                    case 1:
                        settings = new SettingsModbusRtu(_model.GetTiParameter());
                        break;
                    case 2:
                        settings = new SettingsProfibusDP(_model.GetTiParameter());
                        break;
                    case 3:
                        settings = new SettingsModbusTcp(_model.GetTiParameter());
                        break;
                    case 4:
                        settings = new SettingsProfiNet(_model.GetTiParameter());
                        break;
                    default:
                        // Any stored type outside 0 to 4 throws an ArgumentException here.
                        throw new ArgumentException("Unknown TI125 Type");
                }

                settings.ShowDialog();
                if (settings.DialogResult == DialogResult.OK)
                {
                    _model.SetTiParameter(settings.Parameter);
                }

                // A new form is built on each Show, so each one is disposed after use.
                settings.Dispose();
            }
            _modelEventsEnabled = false;
        }

        public TypeSelectionPresenter(MainModel model, TypeSelectionView view) : base(view)
        {
            _model = model;
            _view = view;
            _view.OkClick += OkClick;
            _model.Changed += ModelChanged;
            _viewEventsEnabled = true;
            _modelEventsEnabled = false;
        }

        private void OkClick(object sender, EventArgs e)
        {
            _model.SetDeviceType(_view.GetTI125Type());
            _view.Close();
        }

        public void ModelChanged(object sender, EventArgs e)
        {

        }
    }
}
