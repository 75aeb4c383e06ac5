using System;

namespace VelveMex.CommunicationLayer.Server
{
	/// <summary>
	/// A channel of the server: it tells its users who joins and leaves, and delivers its messages to them.
	/// </summary>
	public class ServerChannel : BaseChannel
	{
		private CommProtocolMessageFactory messageFactory = new CommProtocolMessageFactory();

		public ServerChannel(Guid channelId, string channelName):base(channelId, channelName)
		{
		}

		public override void JoinChannel(IUser user)
		{
			base.JoinChannel(user);
			SendMessage(messageFactory.CreateEventMessageUserJoinedChannel(ChannelId, user));
		}

		public override void LeaveChannel(Guid userId)
		{
			IUser user = users.GetUserById(userId);
			base.LeaveChannel(userId);
			if(user != null)
			{
				SendMessage(messageFactory.CreateEventMessageUserLeftChannel(ChannelId, user.UserId, user.Username));
			}
		}

		/// <summary>
		/// Sends a copy of the message to every user of this channel.
		/// </summary>
		public override void SendMessage(IMessage message)
		{
			message.ContainerId = ChannelId;

			lock(users.SyncRoot)
			{
				foreach(IUser user in users)
				{
					user.SendMessage(Message.Copy(message, user.UserId));
				}
			}
		}
	}
}
