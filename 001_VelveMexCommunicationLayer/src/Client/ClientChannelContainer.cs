/*
 * Runs the client side of a channel router over one TCP session. Each operation sends a command
 * message and blocks until the reader thread delivers the answer with the same correlation id.
 * Request registers a Pending entry before it sends, ReceiveMessage signals that entry from the
 * reader thread, and OnClosed wakes every waiter when the session ends, which Request turns into
 * an IOException. Server events update onlineUsers and the local channels before they are raised
 * again. Every command throws InvalidOperationException until Connect has opened the session, and
 * later commands send the userId that Connect stored.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace VelveMex.CommunicationLayer.Client
{
	/// <summary>
	/// The client side of the router: each operation sends its command to the server over TCP and waits
	/// for the answer; the server's events keep the users and channels known here and are raised again.
	/// Events are raised on the connection's reader thread.
	/// </summary>
	public class ClientChannelContainer : BaseChannelContainer
	{
		/// <summary>
		/// One waiting command. The reader thread stores the answer in Response and sets Done, so a
		/// null Response after Done means the connection closed first.
		/// </summary>
		private class Pending
		{
			public ManualResetEvent Done = new ManualResetEvent(false);
			public IMessage Response;
		}

		private string address;
		private int port;
		private TcpSession session;
		/// <summary>
		/// Waiting commands, keyed by correlation id. Both callers and the reader thread touch it,
		/// so every access locks it.
		/// </summary>
		private Dictionary<Guid, Pending> pending = new Dictionary<Guid, Pending>();
		private UserCollection onlineUsers = new UserCollection();
		private Guid userId;
		private string username = string.Empty;
		/// <summary>
		/// Default of 10000 ms, so an unanswered command throws TimeoutException after ten seconds.
		/// </summary>
		private int responseTimeout = 10000;

		public ClientChannelContainer(string address, int port)
		{
			this.address = address;
			this.port = port;
		}

		/// <summary>
		/// Milliseconds an operation waits for the server's answer.
		/// </summary>
		public int ResponseTimeout{get{return responseTimeout;}set{responseTimeout = value;}}
		public Guid UserId{get{return userId;}}
		public string Username{get{return username;}}
		/// <summary>
		/// True only after a Connect has succeeded and before Close clears the session and the user
		/// id.
		/// </summary>
		public bool IsConnected{get{return session != null && userId != Guid.Empty;}}
		/// <summary>
		/// The connected users this client knows.
		/// </summary>
		public UserCollection OnlineUsers{get{return onlineUsers;}}

		/// <summary>
		/// Sends a command and blocks until its answer arrives. The entry is registered before
		/// sending, so a fast answer always finds a waiter. Throws TimeoutException, IOException if
		/// the connection closed first, or CommProtocolException carrying the status of an Error
		/// answer; otherwise it returns the Document answer.
		/// </summary>
		private IMessage Request(IMessage command)
		{
			// A local copy, so a concurrent Close that sets session to null can't change the value
			// between the check and the send.
			TcpSession current = session;
			if(current == null)
			{
				throw new InvalidOperationException("Not connected");
			}
			Pending waiting = new Pending();
			lock(pending) pending[command.CorrelationId] = waiting;
			try
			{
				current.SendMessage(command);
				// WaitOne returns false on timeout; true comes either from an answer or from
				// OnClosed setting every waiter.
				if(!waiting.Done.WaitOne(responseTimeout))
				{
					throw new TimeoutException(string.Format("No answer to command {0}", command.Code));
				}
				if(waiting.Response == null)
				{
					throw new IOException("Connection closed");
				}
				if(waiting.Response.Type == MessageTypes.Error)
				{
					throw new CommProtocolException(command.Code, CommProtocolMessageInterpreter.ParseResponseStatus(waiting.Response));
				}
				return waiting.Response;
			}
			finally
			{
				// Removed on every path, so an answer that arrives after a timeout finds no entry
				// and ReceiveMessage drops it.
				lock(pending) pending.Remove(command.CorrelationId);
			}
		}

		public override void Connect(Guid userId, string username, string password)
		{
			// A second Connect on an open session reuses that session and only sends the connect
			// command again.
			bool opening = session == null;
			if(opening)
			{
				TcpSession opened = new TcpSession(new TcpClient(address, port));
				session = opened;
				// From here on, received messages go to OnReceived and the end of the session goes
				// to OnClosed; Request below waits on that delivery.
				opened.Start(OnReceived, OnClosed);
			}
			try
			{
				Request(messageFactory.CreateCommandMessageConnect(userId, username, password));
			}
			catch
			{
				// On failure, only a session this call opened is torn down; an existing session is
				// left as it was.
				if(opening) Close();
				throw;
			}
			// Stored only after the server has accepted, so IsConnected stays false after a
			// refused connect.
			this.userId = userId;
			this.username = username;
		}

		public override void Connect(Guid userId, string username)
		{
			Connect(userId, username, string.Empty);
		}

		public override void Connect(Guid userId)
		{
			Connect(userId, string.Empty, string.Empty);
		}

		public override void Disconnect(Guid userId)
		{
			// The finally block runs Close even when the server answers with an error or the wait
			// times out, so the local state is reset either way.
			try
			{
				Request(messageFactory.CreateCommandMessageDisconnect(userId, username, true, false));
			}
			finally
			{
				Close();
			}
		}

		/// <summary>
		/// Clears session first, so concurrent senders throw InvalidOperationException. It then
		/// clears the local users and channels and closes the socket last.
		/// </summary>
		private void Close()
		{
			TcpSession current = session;
			session = null;
			userId = Guid.Empty;
			onlineUsers.Clear();
			channels.Clear();
			if(current != null)
			{
				current.Close();
			}
		}

		public override Guid CreateChannel(string channelName)
		{
			Guid channelId;
			// Adds the new channel locally at once rather than waiting for the server's event 55.
			// KnownChannel keeps that later event from creating a second copy.
			CommProtocolMessageInterpreter.ParseResponseMessageCreateChannel(Request(messageFactory.CreateCommandMessageCreateChannel(userId, channelName)), out channelId);
			KnownChannel(channelId, channelName);
			return channelId;
		}

		public override void DestroyChannel(Guid channelId)
		{
			// Nothing is removed here; the local channel is removed when event 56 arrives.
			Request(messageFactory.CreateCommandMessageDestroyChannel(userId, channelId));
		}

		public override ChannelCollection GetChannels()
		{
			// Brings the local collection in line with the server's list. Stale channels are
			// dropped and new ones added, while existing channel objects and their users are kept.
			IDictionary<Guid, string> found = CommProtocolMessageInterpreter.ParseResponseMessageGetChannels(Request(messageFactory.CreateCommandMessageGetChannels(userId)));
			// The loop enumerates a snapshot, so removing channels inside it is allowed.
			foreach(IChannel channel in channels)
			{
				if(!found.ContainsKey(channel.ChannelId))
				{
					channels.RemoveChannel(channel.ChannelId);
				}
			}
			foreach(KeyValuePair<Guid, string> channel in found)
			{
				KnownChannel(channel.Key, channel.Value);
			}
			return channels;
		}

		public override IChannel GetChannelById(Guid channelId)
		{
			try
			{
				IDictionary<Guid, string> found = CommProtocolMessageInterpreter.ParseResponseMessageGetChannels(Request(messageFactory.CreateCommandMessageGetChannelById(userId, channelId)));
				// The answer holds the one channel asked for. A NotFound error becomes null; any
				// other error is rethrown.
				return KnownChannel(channelId, found[channelId]);
			}
			catch(CommProtocolException e)
			{
				if(e.StatusCode == (int)CommProtocolStatusCodes.NotFound) return null;
				throw;
			}
		}

		/// <summary>
		/// Returns the local channel for an id, creating and adding it the first time the id is
		/// seen. The lock on SyncRoot makes the lookup and the add one step, so two threads can't
		/// create two objects for one id. An existing channel keeps its first name.
		/// </summary>
		private IChannel KnownChannel(Guid channelId, string channelName)
		{
			lock(channels.SyncRoot)
			{
				IChannel channel = channels.GetChannelById(channelId);
				if(channel == null)
				{
					channel = new ClientChannel(this, channelId, channelName);
					channels.AddChannel(channel);
				}
				return channel;
			}
		}

		/// <summary>
		/// Asks the server for the connected users and keeps them in OnlineUsers.
		/// </summary>
		public override UserCollection GetUsers()
		{
			// The getUsers answer carries no metadata, because the factory writes none for it, so
			// metadata is carried over from the previously known user. Example: if user A is known
			// with metadata m and appears in the answer, the new A object gets m before it
			// replaces the old one.
			UserCollection found = CommProtocolMessageInterpreter.ParseResponseMessageGetUsers(Request(messageFactory.CreateCommandMessageGetUsers(userId)));
			lock(onlineUsers.SyncRoot)
			{
				foreach(BaseUser user in found)
				{
					BaseUser known = onlineUsers.GetUserById(user.UserId) as BaseUser;
					if(known != null) user.Metadata = known.Metadata;
				}
				// The list is cleared and refilled under the same lock, so readers that lock
				// SyncRoot never see a half-built list.
				onlineUsers.Clear();
				foreach(IUser user in found)
				{
					onlineUsers.AddUser(user);
				}
			}
			// Returns the shared collection, not a copy, so callers should iterate it under
			// SyncRoot.
			return onlineUsers;
		}

		public override IUser GetUserById(Guid userId)
		{
			try
			{
				// this.userId is the sender; the parameter is the user being looked up.
				return CommProtocolMessageInterpreter.ParseResponseMessageGetUserById(Request(messageFactory.CreateCommandMessageGetUserById(this.userId, userId)));
			}
			catch(CommProtocolException e)
			{
				if(e.StatusCode == (int)CommProtocolStatusCodes.NotFound) return null;
				throw;
			}
		}

		public override bool IsUserConnected(Guid userId)
		{
			return CommProtocolMessageInterpreter.ParseResponseMessageIsUserOnline(Request(messageFactory.CreateCommandMessageIsUserOnline(this.userId, userId)));
		}

		/// <summary>
		/// Joins a channel; returns its users.
		/// </summary>
		public UserCollection JoinChannel(Guid channelId)
		{
			// The answer lists the channel's users. They are added to the local channel only if
			// this client already knows it, for example through GetChannels or CreateChannel.
			UserCollection found = CommProtocolMessageInterpreter.ParseResponseMessageGetUsers(Request(messageFactory.CreateCommandMessageJoinChannel(userId, channelId)));
			IChannel channel = channels.GetChannelById(channelId);
			if(channel != null)
			{
				foreach(IUser user in found)
				{
					channel.JoinChannel(user);
				}
			}
			return found;
		}

		public void LeaveChannel(Guid channelId)
		{
			Request(messageFactory.CreateCommandMessageLeaveChannel(userId, channelId));
			IChannel channel = channels.GetChannelById(channelId);
			if(channel != null)
			{
				// Destroy only empties the local user list; the channel stays in the collection.
				channel.Destroy();
			}
		}

		/// <summary>
		/// Asks for the match the user left while in progress (command 69).
		/// </summary>
		public Guid GetLeavedMatch(string username, out int lostPosition)
		{
			Guid matchId;
			CommProtocolMessageInterpreter.ParseResponseMessageLeavedMatch(Request(messageFactory.CreateCommandMessageLeavedMatch(userId, username)), out matchId, out lostPosition);
			return matchId;
		}

		/// <summary>
		/// Asks for the tournament status, optionally starting it (command 70).
		/// </summary>
		public int GetTorneoStatusAndStart(string username, bool start, int torneoID, out int turnoID, out string metadata)
		{
			int status;
			// The torneoId read back from the answer lands in the parameter's local copy, so only
			// status, turnoID and metadata reach the caller.
			CommProtocolMessageInterpreter.ParseResponseMessageGetStatusTorneoAndStart(
				Request(messageFactory.CreateCommandMessageGetStatusTorneoAndStart(userId, username, start, torneoID)), out status, out torneoID, out turnoID, out metadata);
			return status;
		}

		/// <summary>
		/// Sends a data message: to a user (destinationId), a channel's users (containerId), everyone (Message.Everyone)
		/// or the server (both Guid.Empty).
		/// </summary>
		public void SendDataMessage(Guid destinationId, Guid containerId, int code, string body)
		{
			SendDataMessage(new Message(MessageTypes.Data, code, userId, destinationId, containerId, body));
		}

		public override void SendDataMessage(IMessage message)
		{
			// Overwrites any sender the caller set, so messages from ClientChannel.SendMessage go
			// out as this user.
			message.SenderId = userId;
			SendSystemMessage(message);
		}

		public override void SendSystemMessage(IMessage message)
		{
			TcpSession current = session;
			if(current == null)
			{
				throw new InvalidOperationException("Not connected");
			}
			current.SendMessage(message);
		}

		/// <summary>
		/// Runs on the reader thread, and so does every handler raised from here.
		/// </summary>
		private void OnReceived(TcpSession from, IMessage message)
		{
			ReceiveMessage(message);
		}

		public override void ReceiveMessage(IMessage message)
		{
			switch(message.Type)
			{
				case MessageTypes.Document:
				case MessageTypes.Error:
				{
					// Answers and errors are matched to the waiting command by correlation id. One
					// with no waiter, such as an answer arriving after a timeout, is dropped.
					Pending waiting;
					lock(pending) pending.TryGetValue(message.CorrelationId, out waiting);
					if(waiting != null)
					{
						waiting.Response = message;
						waiting.Done.Set();
					}
					break;
				}
				case MessageTypes.Event:
				{
					ProcessEventMessage(message);
					break;
				}
				case MessageTypes.Data:
				{
					OnDataMessageReceived(new MessageEventArgs(message));
					break;
				}
				default:
				{
					logger.WarnFormat("Message {0} {1} not expected by a client", message.Type, message.Code);
					break;
				}
			}
		}

		private void ProcessEventMessage(IMessage message)
		{
			Guid id;
			string name;
			BaseUser user;
			// Looked up before the switch for events 59 and 60, which name their channel in
			// ContainerId. The other codes ignore it or look the channel up again.
			IChannel channel = channels.GetChannelById(message.ContainerId);

			switch(message.Code)
			{
				case 50:
					// Event 50 carries metadata, which is passed on in the event args and kept on
					// the user, so GetUsers can carry it over later.
					user = CommProtocolMessageInterpreter.ParseEventMessageUserConnected(message);
					onlineUsers.AddUser(user);
					UserEventArgs connected = new UserEventArgs(user);
					connected.UserMetadata = user.Metadata;
					OnUserConnected(connected);
					break;
				case 51:
					CommProtocolMessageInterpreter.ParseEventMessageUserDisconnected(message, out id, out name);
					onlineUsers.RemoveUser(id);
					OnUserDisconnected(new UserEventArgs(id, name, false, false));
					break;
				case 55:
					CommProtocolMessageInterpreter.ParseEventMessageChannelCreated(message, out id, out name);
					KnownChannel(id, name);
					OnChannelCreated(new ChannelEventArgs(id, name));
					break;
				case 56:
					CommProtocolMessageInterpreter.ParseEventMessageChannelDestroyed(message, out id, out name);
					// The channel is fetched by the id in the body, removed from the collection,
					// then emptied, so ChannelDestroyed handlers no longer find it.
					channel = channels.GetChannelById(id);
					channels.RemoveChannel(id);
					if(channel != null) channel.Destroy();
					OnChannelDestroyed(new ChannelEventArgs(id, name));
					break;
				case 59:
					user = CommProtocolMessageInterpreter.ParseEventMessageUserJoinedChannel(message);
					// Events for a channel this client doesn't know still reach the handlers, just
					// without a local update.
					if(channel != null) channel.JoinChannel(user);
					UserEventArgs joined = new UserEventArgs(user);
					joined.ChannelId = message.ContainerId;
					Raise(UserJoinedChannel, joined);
					break;
				case 60:
					CommProtocolMessageInterpreter.ParseEventMessageUserLeftChannel(message, out id, out name);
					if(channel != null) channel.LeaveChannel(id);
					UserEventArgs left = new UserEventArgs(id, name, false, false);
					left.ChannelId = message.ContainerId;
					Raise(UserLeftChannel, left);
					break;
				default:
					logger.WarnFormat("Event {0} not known", message.Code);
					break;
			}
		}

		/// <summary>
		/// The event's delegate is copied into the parameter at the call, so the null check and the
		/// invocation see the same handler list.
		/// </summary>
		private void Raise(UserEventHandler handler, UserEventArgs e)
		{
			if(handler != null)
			{
				handler(this, e);
			}
		}

		/// <summary>
		/// Runs when the session ends. Waiters are woken first, so each blocked Request sees a null
		/// Response and throws IOException. The check against session skips the reset when the
		/// closed session is no longer the current one.
		/// </summary>
		private void OnClosed(TcpSession closed)
		{
			lock(pending)
			{
				foreach(Pending waiting in pending.Values)
				{
					waiting.Done.Set();
				}
			}
			if(session == closed)
			{
				Close();
				if(ConnectionClosed != null)
				{
					ConnectionClosed(this, EventArgs.Empty);
				}
			}
		}

		/// <summary>
		/// Raised when a user joins a channel this client knows (ChannelId tells which).
		/// </summary>
		public event UserEventHandler UserJoinedChannel;

		/// <summary>
		/// Raised when a user leaves a channel this client knows (ChannelId tells which).
		/// </summary>
		public event UserEventHandler UserLeftChannel;

		/// <summary>
		/// Raised when the server closes the connection.
		/// </summary>
		public event EventHandler ConnectionClosed;
	}
}
