/*
 * Opens the TA test dialog showing register 40001, read through the model's TI interface. Recall
 * writes the recall-page escape for the entered page and reads the register again so the dialog
 * shows its new value.
 */
using System;
using TextLink_V3.Model;
using TextLink_V3.View;

namespace TextLink_V3.Presenters
{
    public class TaTestPresenter : Presenter<IView>
    {
        private MainModel _model;
        private TaTestView _view;

        public void Show()
        {
            // Read before opening, because ShowDialog blocks until the dialog closes.
            ShowPageModeRegister();
            _view.ShowDialog();
        }

        public TaTestPresenter(MainModel model, TaTestView view) : base(view)
        {
            _model = model;
            _view = view;
            _view.RecallClick += RecallClick;
        }

        private void RecallClick(object sender, EventArgs e)
        {
            _model.TiInterface.WriteNormalMode(EscGenerator.getRecallPage(_view.GetPageNumber()));
            ShowPageModeRegister();
        }

        private void ShowPageModeRegister()
        {
            _model.TiInterface.ReadPageModeRegister40001(out UInt16 register);
            _view.SetPageModeRegister(register);
        }
    }
}
