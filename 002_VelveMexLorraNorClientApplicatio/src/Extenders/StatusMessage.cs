/*
 * Shows each registered menu item's status text in a shared status label while the pointer is on
 * the item, and puts the earlier label text back when the pointer leaves or the item is clicked.
 * SetStatusMessage records the text and hooks the item's events; the two handlers then swap the
 * label text, keeping in previousText what the label showed before.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace VelveMex.LorraNor.ClientApplication.Extenders
{
	/// <summary>
	/// Shows an item's message in the StatusBar label while the item is hovered.
	/// </summary>
	[ProvideProperty("StatusMessage", typeof(ToolStripItem))]
	public class StatusMessage : Component, IExtenderProvider
	{
		private Dictionary<ToolStripItem, string> messages = new Dictionary<ToolStripItem, string>();
		private ToolStripStatusLabel statusBar;
		private string previousText;

		public ToolStripStatusLabel StatusBar
		{
			get { return this.statusBar; }
			set { this.statusBar = value; }
		}

		public bool CanExtend(object extendee)
		{
			return extendee is ToolStripItem;
		}

		public string GetStatusMessage(ToolStripItem item)
		{
			string message;
			return this.messages.TryGetValue(item, out message) ? message : null;
		}

		public void SetStatusMessage(ToolStripItem item, string message)
		{
			// Hooking only on the first registration keeps a changed message from adding a second
			// set of handlers to the same item.
			if (!this.messages.ContainsKey(item))
			{
				item.MouseEnter += new EventHandler(this.OnItemEnter);
				item.MouseLeave += new EventHandler(this.OnItemLeave);
				item.Click += new EventHandler(this.OnItemLeave);
			}
			this.messages[item] = message;
		}

		private void OnItemEnter(object sender, EventArgs e)
		{
			string message = this.GetStatusMessage((ToolStripItem)sender);
			if (this.statusBar != null && !string.IsNullOrEmpty(message))
			{
				// When the label already shows some item's message, that text is not saved, so
				// previousText keeps the text from before any hover.
				if (!this.messages.ContainsValue(this.statusBar.Text))
				{
					this.previousText = this.statusBar.Text;
				}
				this.statusBar.Text = message;
			}
		}

		private void OnItemLeave(object sender, EventArgs e)
		{
			// The label keeps any text set meanwhile by someone else (e.g. the connection state).
			string message = this.GetStatusMessage((ToolStripItem)sender);
			if (this.statusBar != null && !string.IsNullOrEmpty(message) && this.statusBar.Text == message)
			{
				this.statusBar.Text = this.previousText;
			}
		}
	}
}
