using System;
using System.Threading;
using System.Windows.Forms;

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	/// <summary>
	/// Shows a splash form on its own UI thread while the program starts, until Close is called.
	/// </summary>
	public static class SplashHelper
	{
		private static object syncRoot = new Object();
		private static Form splash;

		/// <summary>
		/// Creates a form of the given type (it needs a public parameterless constructor) and shows it;
		/// returns once it is on screen. A splash already shown is closed first.
		/// </summary>
		public static void Show(Type splashFormType)
		{
			Close();
			ManualResetEvent shown = new ManualResetEvent(false);
			Thread thread = new Thread(delegate()
			{
				try
				{
					Form form = (Form)Activator.CreateInstance(splashFormType);
					form.Shown += delegate { shown.Set(); };
					lock (syncRoot)
					{
						splash = form;
					}
					Application.Run(form);
				}
				finally
				{
					shown.Set();
				}
			});
			thread.SetApartmentState(ApartmentState.STA);
			thread.IsBackground = true;
			thread.Start();
			shown.WaitOne();
		}

		/// <summary>
		/// Closes the splash form, from any thread; does nothing when none is shown.
		/// </summary>
		public static void Close()
		{
			Form form;
			lock (syncRoot)
			{
				form = splash;
				splash = null;
			}
			if (form != null && form.IsHandleCreated && !form.IsDisposed)
			{
				form.Invoke(new MethodInvoker(form.Close));
			}
		}
	}
}
