/*
 * Defines the channel contract, a base channel that keeps its joined users in a UserCollection,
 * and a keyed collection of channels. BaseChannel leaves SendMessage to subclasses. Its users
 * field stays null until Initialize runs, so a subclass must call Initialize before any join,
 * leave, lookup or destroy. ChannelCollection wraps a synchronized Hashtable and enumerates over a
 * snapshot, so callers can remove channels while they iterate.
 */
using System;
using System.Collections;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// A channel (a room) hosted by a container, with the users who joined it.
	/// </summary>
	public interface IChannel
	{
		Guid ChannelId{get;}
		string ChannelName{get;}
		UserCollection Users{get;}
		void JoinChannel(IUser user);
		void LeaveChannel(Guid userId);
		bool IsUserInChannel(Guid userId);
		void SendMessage(IMessage message);
		void Destroy();
	}

	public abstract class BaseChannel : IChannel
	{
		private Guid channelId;
		private string channelName;
		/// <summary>
		/// Null until Initialize runs; JoinChannel, LeaveChannel, IsUserInChannel and Destroy all
		/// use it.
		/// </summary>
		protected UserCollection users;

		protected BaseChannel(Guid channelId, string channelName)
		{
			this.channelId = channelId;
			this.channelName = channelName;
		}

		public Guid ChannelId{get{return channelId;}}
		public string ChannelName{get{return channelName;}}
		public UserCollection Users{get{return users;}}

		/// <summary>
		/// Prepares the channel to take users.
		/// </summary>
		public virtual void Initialize()
		{
			// Each call makes a fresh collection, so calling Initialize again drops the users
			// already joined.
			users = new UserCollection();
		}

		public virtual void JoinChannel(IUser user)
		{
			users.AddUser(user);
		}

		public virtual void LeaveChannel(Guid userId)
		{
			users.RemoveUser(userId);
		}

		public bool IsUserInChannel(Guid userId)
		{
			return users.ContainsUser(userId);
		}

		public abstract void SendMessage(IMessage message);

		/// <summary>
		/// Empties the channel.
		/// </summary>
		public virtual void Destroy()
		{
			users.Clear();
		}
	}

	/// <summary>
	/// A synchronized collection of channels keyed by channel id.
	/// </summary>
	public class ChannelCollection : IEnumerable
	{
		/// <summary>
		/// Each single call is locked by the synchronized wrapper, but a check-then-add sequence
		/// still needs a lock on SyncRoot.
		/// </summary>
		private Hashtable channels = Hashtable.Synchronized(new Hashtable());

		public object SyncRoot{get{return channels.SyncRoot;}}
		public int Count{get{return channels.Count;}}

		public void AddChannel(IChannel channel)
		{
			// The indexer replaces a channel with the same id instead of throwing, as
			// Hashtable.Add would.
			channels[channel.ChannelId] = channel;
		}

		public void RemoveChannel(Guid channelId)
		{
			channels.Remove(channelId);
		}

		public void Clear()
		{
			channels.Clear();
		}

		public bool ContainsChannel(Guid channelId)
		{
			return channels.ContainsKey(channelId);
		}

		public IChannel GetChannelById(Guid channelId)
		{
			// Returns null for an unknown id, because the Hashtable indexer returns null for a
			// missing key.
			return (IChannel)channels[channelId];
		}

		public IEnumerator GetEnumerator()
		{
			// Copies the values first, so the loop sees a snapshot and removals during it don't
			// break the enumeration.
			return new ArrayList(channels.Values).GetEnumerator();
		}
	}

	public class ChannelEventArgs : EventArgs
	{
		private Guid channelId;
		private string channelName;

		public ChannelEventArgs(Guid channelId, string channelName)
		{
			this.channelId = channelId;
			this.channelName = channelName;
		}

		public Guid ChannelId{get{return channelId;}}
		public string ChannelName{get{return channelName;}}
	}

	public delegate void ChannelEventHandler(object sender, ChannelEventArgs e);
}
