/*
 * Shows the modal progress window for a page erase or upload and fills it from the model. Show
 * records which transfer to run and opens the dialog, whose Load handler starts that transfer and
 * enables model events. Each Changed after that copies title, messages and progress into the
 * window and closes it once the worker is no longer busy. Cancel in the window asks the worker to
 * stop, and interface errors appear in a message box.
 */
using System;
using TextLink_V3.Model;
using TextLink_V3.View;
using System.Windows.Forms;

namespace TextLink_V3.Presenters
{
    class TiTransferStatusPresenter : Presenter<IView>
    {
        private MainModel _model;
        private TiTransferStatusView _view;
        private bool _viewEventsEnabled;
        private bool _modelEventsEnabled;
        private bool _erase;

        public void Show(bool erase)
        {
            _erase = erase;
            _view.ShowDialog();   // the transfer starts as the window loads (OnViewLoad)
            // Once the dialog has closed, later model changes no longer reach the closed window.
            _modelEventsEnabled = false;
        }

        // the window has its handle now, so the transfer's progress and end can reach it
        protected override void OnViewLoad(object sender, EventArgs e)
        {
            if (_erase) { _model.TiInterface.ErasePages(); }
            else { _model.TiInterface.UpLoadPages(_model.getUsedPages()); }
            _modelEventsEnabled = true;
        }

        public TiTransferStatusPresenter(MainModel model, TiTransferStatusView view) : base(view)
        {
            _model = model;
            _view = view;
            _view.Cancel += TransferCancelled;

            _model.Changed += ModelChanged;
            _model.TiInterface.Error += InterfaceError;

            _viewEventsEnabled = true;
            // Off until a transfer starts, so edits in the main window do not touch this dialog.
            _modelEventsEnabled = false;
        }

        private void InterfaceError(object sender, EventArgs e)
        {
            MessageBox.Show(_model.TiInterface.ErrorString, "Comunication error", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        private void TransferCancelled(object sender, EventArgs e)
        {
            _model.TiInterface.CancelTransfer();
        }

        public void ModelChanged(object sender, EventArgs e)
        {
            if (_modelEventsEnabled)
            {
                _modelEventsEnabled = false;
                _view.Invoke(new Action(() => {
                    _view.SetTitel(_model.TiInterface.GetTitel());
                    _view.SetMessage1(_model.TiInterface.GetMessage1());
                    _view.SetMessage2(_model.TiInterface.GetMessage2());
                    _view.SetProgress(_model.TiInterface.GetProgress());
                    // The worker is no longer busy when its completion raises Changed, so the last
                    // update closes the window.
                    if(!_model.TiInterface.TransferIsBusy()) { _view.Close(); }
                    _modelEventsEnabled = true;
                }));
            }
        }
    }
}
