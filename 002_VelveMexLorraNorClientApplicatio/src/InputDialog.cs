using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace VelveMex.LorraNor.ClientApplication
{
	/// <summary>
	/// A small modal dialog asking for a few texts (the connect dialog's user name and password, an instant message).
	/// </summary>
	internal class InputDialog : Form
	{
		private TextBox[] boxes;

		private InputDialog(string title, int passwordIndex, string[] labels)
		{
			this.Text = title;
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.StartPosition = FormStartPosition.CenterParent;
			this.MinimizeBox = this.MaximizeBox = this.ShowInTaskbar = false;
			this.ClientSize = new Size(330, 48 + labels.Length * 28);
			this.boxes = new TextBox[labels.Length];
			for (int i = 0; i < labels.Length; i++)
			{
				this.Controls.Add(new Label { Text = labels[i], Location = new Point(10, 13 + i * 28), AutoSize = true });
				this.boxes[i] = new TextBox { Location = new Point(110, 10 + i * 28), Width = 210 };
				if (i == passwordIndex) this.boxes[i].PasswordChar = '*';
				this.Controls.Add(this.boxes[i]);
			}
			Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(164, 14 + labels.Length * 28) };
			Button cancel = new Button { Text = "Annulla", DialogResult = DialogResult.Cancel, Location = new Point(245, 14 + labels.Length * 28) };
			this.Controls.Add(ok);
			this.Controls.Add(cancel);
			this.AcceptButton = ok;
			this.CancelButton = cancel;
		}

		/// <summary>
		/// The texts typed, or null when the user cancels. The box at passwordIndex hides what is typed.
		/// </summary>
		public static string[] Ask(IWin32Window owner, string title, int passwordIndex, params string[] labels)
		{
			using (InputDialog dialog = new InputDialog(title, passwordIndex, labels))
			{
				return dialog.ShowDialog(owner) == DialogResult.OK ? dialog.boxes.Select(b => b.Text).ToArray() : null;
			}
		}
	}
}
