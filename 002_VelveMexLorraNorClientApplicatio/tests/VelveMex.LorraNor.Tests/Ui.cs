using System;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace VelveMex.LorraNor.Tests
{
	/// <summary>
	/// Runs Windows Forms code on its own STA thread and reaches the window's private fields.
	/// </summary>
	static class Ui
	{
		public static void Run(Action action)
		{
			Exception error = null;
			Thread t = new Thread(() => { try { action(); } catch (Exception ex) { error = ex; } });
			t.SetApartmentState(ApartmentState.STA);
			t.Start();
			t.Join();
			if (error != null)
			{
				throw new Exception("UI thread failed", error);
			}
		}

		public static T Field<T>(object owner, string name)
		{
			return (T)owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(owner);
		}

		/// <summary>
		/// Presses OK (the accept button) on every modal dialog opened while action runs.
		/// </summary>
		public static void AcceptDialogs(Action action)
		{
			System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
			timer.Interval = 300;
			timer.Tick += delegate
			{
				foreach (Form f in Application.OpenForms)
				{
					if (f.Modal && f.Visible)
					{
						if (f.AcceptButton != null) f.AcceptButton.PerformClick(); else f.DialogResult = DialogResult.OK;
						break;
					}
				}
			};
			timer.Start();
			try { action(); } finally { timer.Dispose(); }
		}
	}
}
