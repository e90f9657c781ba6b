using System;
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
    }
}
