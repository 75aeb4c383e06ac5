using System;

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	public delegate void ChatPanelEventHandler(object sender, ChatPanelEventArgs e);

	/// <summary>
	/// A message sent from a ChatPanel: escaped text with its emo and link elements.
	/// </summary>
	public class ChatPanelEventArgs : EventArgs
	{
		private string message;

		public ChatPanelEventArgs(string message)
		{
			this.message = message;
		}

		public string Message { get { return this.message; } }
	}
}
