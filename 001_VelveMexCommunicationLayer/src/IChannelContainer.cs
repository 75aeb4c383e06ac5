using System;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// A container of users and channels.
	/// </summary>
	public interface IChannelContainer
	{
		ChannelCollection Channels{get;}
		void Connect(Guid userId, string username, string password);
		void Disconnect(Guid userId);
		Guid CreateChannel(string channelName);
		void DestroyChannel(Guid channelId);
		ChannelCollection GetChannels();
		IChannel GetChannelById(Guid channelId);
		UserCollection GetUsers();
		IUser GetUserById(Guid userId);
		bool IsUserConnected(Guid userId);
		event ChannelEventHandler ChannelCreated;
		event ChannelEventHandler ChannelDestroyed;
		event UserEventHandler UserConnected;
		event UserEventHandler UserDisconnected;
	}

	/// <summary>
	/// One connection to the server: its id and the name of the user connected through it.
	/// </summary>
	public interface ISession
	{
		Guid SessionId{get;}
		string SessionName{get;}
		void SendMessage(IMessage message);
	}
}
