using System;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// This abstract class implements basic behaviour of a data message router. 
	/// It handles users and channels. It also cotains a message factory.
	/// </summary>
	public abstract class BaseChannelContainer : BaseMessageConsumer, IChannelContainer
	{		
		
		/// <summary>
		/// Message factory used at this level of communication.
		/// </summary>
		protected CommProtocolMessageFactory messageFactory;
		
		protected ChannelCollection channels;

		/// <summary>
		/// Gets a collection containing the Channels hosted by this container.
		/// </summary>
		public ChannelCollection Channels{get{return channels;}}
		/// <summary>
		/// Gets a collection containing the users connected to this container.
		/// </summary>
		public UserCollection Users{get{return UserDirectory.GetUsers();}}

		protected BaseChannelContainer():base(Guid.Empty)
		{
			messageFactory = new CommProtocolMessageFactory();
			channels = new ChannelCollection();
		}

		/// <summary>
		/// Connects User to this container and logs on at the same time.
		/// </summary>
		public abstract void Connect(Guid userId);

		/// <summary>
		/// Connects User to this container and logs on at the same time.
		/// </summary>
		public abstract void Connect(Guid userId, string username);

		/// <summary>
		/// Connects User to this container and logs on at the same time.
		/// </summary>
		public abstract void Connect(Guid userId, string username, string password);

		/// <summary>
		/// Disconnects a user from this container and logs off at the same time.
		/// </summary>
		public abstract void Disconnect(Guid userId);

		/// <summary>
		/// Raises the ChannelCreated event.
		/// </summary>
		protected virtual void OnChannelCreated(ChannelEventArgs e)
		{
			if(ChannelCreated != null)
			{
				ChannelCreated(this, e);
			}
		}

		/// <summary>
		/// Raises the ChannelDestroyed event.
		/// </summary>
		protected virtual void OnChannelDestroyed(ChannelEventArgs e)
		{
			if(ChannelDestroyed != null)
			{
				ChannelDestroyed(this, e);
			}
		}

		/// <summary>
		/// Raises the UserConnected event.
		/// </summary>
		protected virtual void OnUserConnected(UserEventArgs e)
		{
			if(UserConnected != null)
			{
				UserConnected(this, e);
			}
		}

		/// <summary>
		/// Raises the UserDisconnected event.
		/// </summary>
		protected virtual void OnUserDisconnected(UserEventArgs e)
		{
			if(UserDisconnected != null)
			{
				UserDisconnected(this, e);
			}
		}

		/// <summary>
		/// Creates a new channel and assigns it with the specified name. After creation the channel is advertised.
		/// </summary>
		public abstract Guid CreateChannel(string channelName);

		/// <summary>
		/// Destroys the specified channel.
		/// </summary>
		public abstract void DestroyChannel(Guid channelId);
		
		public abstract ChannelCollection GetChannels();

		public abstract IChannel GetChannelById(Guid channelId);		

		public abstract UserCollection GetUsers();

		public abstract IUser GetUserById(Guid userId);

		public abstract bool IsUserConnected(Guid userId);

		/// <summary>
		/// Event raised by the router after it created a new channel.
		/// </summary>
		public event ChannelEventHandler ChannelCreated;

		/// <summary>
		/// Event raised by the router after it destroyed a channel.
		/// </summary>
		public event ChannelEventHandler ChannelDestroyed;

		/// <summary>
		/// Event raised when a user connects.
		/// </summary>
		public event UserEventHandler UserConnected;

		/// <summary>
		/// Event raised when a user disconnects.
		/// </summary>
		public event UserEventHandler UserDisconnected;
	}
}
