using System;

namespace VelveMex.CommunicationLayer.Client
{
	/// <summary>
	/// A channel as a client knows it: the users it learnt, and its messages sent through the client's container.
	/// </summary>
	public class ClientChannel : BaseChannel
	{
		private ClientChannelContainer container;

		public ClientChannel(ClientChannelContainer container, Guid channelId, string channelName):base(channelId, channelName)
		{
			this.container = container;
			Initialize();
		}

		/// <summary>
		/// Sends a data message to the users of this channel.
		/// </summary>
		public override void SendMessage(IMessage message)
		{
			message.ContainerId = ChannelId;
			container.SendDataMessage(message);
		}
	}
}
