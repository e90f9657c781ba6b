/*
 * Runs the interface dialog modally: Show backs up the model's interface settings, fills the view
 * with view events suppressed, and restores the backup unless the dialog closes with OK. Each user
 * edit is written to the model at once, and _viewEventsEnabled keeps view changes made by this
 * presenter from being written back. Model notifications refresh the view only while the dialog is
 * open, through UpdateWithoutWaiting, and a further one is ignored until the pending refresh has
 * run.
 */
using System;
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.View;

namespace TextLink_V3.Presenters
{
    public class InterfaceSelectionPresenter : Presenter<IView>
    {
        private MainModel _model;
        private InterfaceSelection _view;
        /// <summary>
        /// False while values are pushed into the view, so the change events those values fire are
        /// not written to the model.
        /// </summary>
        private bool _viewEventsEnabled;
        /// <summary>
        /// True only during ShowDialog, and false again while a refresh is pending.
        /// </summary>
        private bool _modelEventsEnabled;

        public void Show()
        {
            // The backup comes first so that Cancel can undo the edits the handlers write straight
            // into the model.
            _model.TiInterface.Backup();

            _viewEventsEnabled = false;
            _view.SetUsbSelected(_model.TiInterface.UsbIsSelected());
            _view.SetIp(_model.TiInterface.GetIp());
            _view.SetPort(_model.TiInterface.GetPort());
            UpdateView();
            _viewEventsEnabled = true;

            _modelEventsEnabled = true;
            _view.ShowDialog();
            _modelEventsEnabled = false;

            // Any result other than OK, including closing the window, restores the backup.
            if (_view.DialogResult != DialogResult.OK)
            {
                _model.TiInterface.Restore();
            }
        }

        public InterfaceSelectionPresenter(MainModel model, InterfaceSelection view) : base(view)
        {
            _model = model;
            _view = view;
            _view.UsbSelectedChanged += UsbSelectedChanged;
            _view.IpChanged += IpChanged;
            _view.PortChanged += PortChanged;
            _view.TestClick += TestClick;
            _model.Changed += ModelChanged;
            _viewEventsEnabled = true;
            _modelEventsEnabled = false;
        }

        private void UsbSelectedChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                // Also blocks re-entry if writing to the model makes the view raise further change
                // events.
                _viewEventsEnabled = false;
                _model.TiInterface.SelectUsbInterface(_view.IsUsbSelected());
                _viewEventsEnabled = true;
            }
        }

        private void IpChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                _model.TiInterface.SetIp(_view.GetIp());
                _viewEventsEnabled = true;
            }
        }

        private void PortChanged(object sender, EventArgs e)
        {
            if (_viewEventsEnabled)
            {
                _viewEventsEnabled = false;
                _model.TiInterface.SetPort(_view.GetPort());
                _viewEventsEnabled = true;
            }
        }

        private void TestClick(object sender, EventArgs e)
        {
            // Refreshes at once so the new interface status shows after the test.
            _model.TiInterface.TestTiOverEth();
            UpdateView();
        }

        /// <summary>
        /// With USB selected the Ethernet fields count as valid and OK is enabled; Test needs
        /// Ethernet with a valid IP and port. For example, Ethernet with a bad port disables both
        /// Test and OK.
        /// </summary>
        private void UpdateView()
        {
            bool usb = _model.TiInterface.UsbIsSelected();
            bool valid = _model.TiInterface.IpAndPortIsValid();
            _view.SetEthernetEnabled(!usb);
            _view.SetIpAndPortValid(usb || valid);
            _view.SetTestEnabled(!usb && valid);
            _view.SetOkEnabled(usb || valid);
            _view.SetStatus(_model.TiInterface.GetInterfaceStatus());
        }

        public void ModelChanged(object sender, EventArgs e)
        {
            if (_modelEventsEnabled)
            {
                // Notifications that arrive before the queued refresh runs are ignored; the
                // refresh reads the model's current state.
                _modelEventsEnabled = false;
                UpdateWithoutWaiting(_view, () => {
                    UpdateView();
                    _modelEventsEnabled = true;
                });
            }
        }
    }
}
