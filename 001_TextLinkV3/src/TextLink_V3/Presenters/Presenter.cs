using System;
using System.Windows.Forms;
using TextLink_V3.View;

namespace TextLink_V3.Presenters
{
    public class Presenter<TView> where TView : class,IView
    {
        public TView View { get; private set; }

        public Presenter(TView view)
        {
            if(view == null)
                { throw new ArgumentNullException("view"); }
            this.View = view;
            this.View.Initialize += OnViewInitialize;
            this.View.Load += OnViewLoad;
        }

        protected virtual void OnViewInitialize(object sender, EventArgs e) { }
        protected virtual void OnViewLoad(object sender, EventArgs e) { }

        // A worker (live display, transfer) raises the model's Changed holding the interface lock, which the window
        // may be waiting for: from a worker the update is posted to the window, not waited for
        protected static void UpdateWithoutWaiting(Control view, Action update)
        {
            if (view.InvokeRequired) { view.BeginInvoke(update); }
            else { view.Invoke(update); }
        }
    }
}
