/*
 * Creates the model and main window, wires them with a MainPresenter, and runs the message loop
 * until the main window closes.
 */
using System;
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.Presenters;
using TextLink_V3.View;

namespace TextLink_V3
{
	static class Program
	{
		[STAThread]
		static void Main()
		{
			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);
			MainModel model = new MainModel();
			MainView view = new MainView();
			new MainPresenter(model, view);
			Application.Run(view);
		}
	}
}
