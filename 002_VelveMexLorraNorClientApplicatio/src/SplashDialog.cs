/*
 * Borderless, top-most start-up window, centred on screen and kept out of the taskbar, that
 * stretches a background image over a 400 by 200 client area and draws the zoomed logo on top.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using VelveMex.LorraNor.ClientApplication.Properties;

namespace VelveMex.LorraNor.ClientApplication
{
	/// <summary>
	/// The start-up splash (shown by SplashHelper until the main window loads).
	/// </summary>
	public class SplashDialog : Form
	{
		public SplashDialog()
		{
			PictureBox logo = new PictureBox();
			logo.Image = Resources.Logo;
			logo.SizeMode = PictureBoxSizeMode.Zoom;
			// The transparent back colour lets the form's background show around the zoomed logo.
			logo.BackColor = Color.Transparent;
			logo.SetBounds(100, 40, 200, 120);
			this.Controls.Add(logo);
			this.BackgroundImage = Resources.SplashBackground;
			this.BackgroundImageLayout = ImageLayout.Stretch;
			this.ClientSize = new Size(400, 200);
			this.FormBorderStyle = FormBorderStyle.None;
			this.StartPosition = FormStartPosition.CenterScreen;
			this.ShowInTaskbar = false;
			this.TopMost = true;
			this.Text = "LorraNor";
		}
	}
}
