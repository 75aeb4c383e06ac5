using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	public delegate void EmoticonSelectedEventHandler(object sender, EmoticonSelectedEventArgs e);

	public class EmoticonSelectedEventArgs : EventArgs
	{
		private string selectedEmoticon;

		public EmoticonSelectedEventArgs(string selectedEmoticon)
		{
			this.selectedEmoticon = selectedEmoticon;
		}

		/// <summary>
		/// The text that stands for the emoticon in a message, e.g. ":)".
		/// </summary>
		public string SelectedEmoticon { get { return this.selectedEmoticon; } }
	}

	/// <summary>
	/// Picker shown in ChatPanel's emoticon drop-down: one button for each emoticon of ChatPanel's
	/// conversion table. The n-th emoticon's image is Emoticons/n.png beside the program, numbered
	/// as Themes/chat.xsl numbers them.
	/// </summary>
	public class ToolStripEmoticonsPanel : ToolStripControlHost
	{
		private const int COLUMNS = 10;

		public event EmoticonSelectedEventHandler EmoticonSelected;

		public ToolStripEmoticonsPanel() : base(new TableLayoutPanel())
		{
			TableLayoutPanel grid = (TableLayoutPanel)this.Control;
			grid.ColumnCount = COLUMNS;
			grid.BackColor = SystemColors.Window;
			string folder = Path.Combine(Application.StartupPath, "Emoticons");
			string[,] table = ChatPanel.EmoticonsConversionTable;
			int count = 0;
			for (int l = table.GetLowerBound(0); l <= table.GetUpperBound(0); l++)
			{
				string code = table[l, 1];
				bool listed = false;
				for (int k = 0; k < l; k++) listed |= table[k, 1] == code;
				if (listed) continue;
				// The first text of a code is the one typed for it (the "(prt)" emoticon is typed "<:o)").
				Button button = new Button();
				button.Size = new Size(36, 24);
				button.Margin = new Padding(1);
				button.FlatStyle = FlatStyle.Flat;
				button.FlatAppearance.BorderSize = 0;
				button.Font = new Font("Tahoma", 7F);
				button.Text = code;
				button.Tag = table[l, 0];
				string imageFile = Path.Combine(folder, count + ".png");
				if (File.Exists(imageFile))
				{
					button.Image = Image.FromFile(imageFile);
				}
				button.Click += new EventHandler(this.OnButtonClick);
				grid.Controls.Add(button, count % COLUMNS, count / COLUMNS);
				count++;
			}
			grid.Size = new Size(COLUMNS * 38, (count + COLUMNS - 1) / COLUMNS * 26);
		}

		/// <summary>
		/// Keeps the grid on the item's bounds (Mono's host leaves it at the size ChatPanel first sets).
		/// </summary>
		protected override void OnBoundsChanged()
		{
			base.OnBoundsChanged();
			this.Control.Bounds = this.Bounds;
		}

		protected virtual void OnEmoticonSelected(EmoticonSelectedEventArgs e)
		{
			if (this.EmoticonSelected != null)
			{
				this.EmoticonSelected(this, e);
			}
		}

		private void OnButtonClick(object sender, EventArgs e)
		{
			this.OnEmoticonSelected(new EmoticonSelectedEventArgs((string)((Button)sender).Tag));
		}
	}
}
