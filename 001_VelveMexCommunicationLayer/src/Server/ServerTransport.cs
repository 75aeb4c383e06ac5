/*
 * Lets TCP clients reach a ServerChannelContainer. A background thread accepts connections and
 * wraps each one in a TcpSession, and each session's reader thread passes incoming messages to the
 * container while holding a lock on it. Answers (Document or Error) go back over the connection
 * their command came from. This uses the answering map, which holds an entry only while
 * ReceiveMessage runs. Any other outgoing message goes to its destination user's session through
 * UserDirectory. Call Start after construction; Stop closes the listener and every session, and
 * each closed session then disconnects its user.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using log4net;

namespace VelveMex.CommunicationLayer.Server
{
	/// <summary>
	/// Lets clients reach a ServerChannelContainer over TCP: one session a connection, each received message
	/// fed to the container, each outgoing message written to its destination's connection.
	/// </summary>
	public class ServerTransport
	{
		private static readonly ILog logger = LogManager.GetLogger(typeof(ServerTransport));
		private ServerChannelContainer container;
		private TcpListener listener;
		/// <summary>
		/// Open sessions, added on accept and removed by OnClosed on the session's own reader
		/// thread.
		/// </summary>
		private SessionCollection sessions = new SessionCollection();
		// Commands being processed, by correlation id: their answers go back to the connection they came from.
		private Dictionary<Guid, TcpSession> answering = new Dictionary<Guid, TcpSession>();

		/// <summary>
		/// The address must parse as an IP literal, and port 0 lets the system choose. The
		/// container's MessageSent is hooked here, so outgoing messages are routed from this point
		/// on.
		/// </summary>
		public ServerTransport(ServerChannelContainer container, string address, int port)
		{
			this.container = container;
			listener = new TcpListener(IPAddress.Parse(address), port);
			container.MessageSent += OnMessageSent;
		}

		public SessionCollection Sessions{get{return sessions;}}

		/// <summary>
		/// The port listened on (the free port chosen when 0 was given).
		/// </summary>
		public int Port{get{return ((IPEndPoint)listener.LocalEndpoint).Port;}}

		/// <summary>
		/// The listener starts before the accept thread, so AcceptTcpClient never runs on a stopped
		/// listener, and Port already holds the real port for the thread name.
		/// </summary>
		public void Start()
		{
			listener.Start();
			Thread thread = new Thread(Accept);
			thread.IsBackground = true;
			thread.Name = "ServerTransport " + Port;
			thread.Start();
			logger.InfoFormat("Listening on {0}", listener.LocalEndpoint);
		}

		public void Stop()
		{
			listener.Stop();
			// Iterates over a copy, because closing a session makes its reader thread call
			// OnClosed, which removes the session from this collection concurrently.
			foreach(TcpSession session in new System.Collections.ArrayList(sessions.GetSessions()))
			{
				session.Close();
			}
		}

		private void Accept()
		{
			while(true)
			{
				TcpClient client;
				try
				{
					// Throws once Stop has closed the listener, which is the only way this loop
					// ends.
					client = listener.AcceptTcpClient();
				}
				catch(Exception e)
				{
					logger.Info("Listener stopped: " + e.Message);
					return;
				}
				TcpSession session = new TcpSession(client);
				sessions.AddSession(session);
				session.Start(OnReceived, OnClosed);
			}
		}

		private void OnReceived(TcpSession session, IMessage message)
		{
			// Serializes the container across all sessions, including the disconnects made in
			// OnClosed.
			lock(container)
			{
				if(message.Type == MessageTypes.Command)
				{
					lock(answering) answering[message.CorrelationId] = session;
				}
				try
				{
					container.ReceiveMessage(message);
				}
				finally
				{
					// Runs even when ReceiveMessage throws. An answer raised after ReceiveMessage
					// has returned finds no entry here and is routed by DestinationId instead.
					lock(answering) answering.Remove(message.CorrelationId);
				}
			}
		}

		private void OnClosed(TcpSession session)
		{
			sessions.RemoveSession(session);
			lock(container)
			{
				BaseUser user = UserDirectory.GetUserById(session.UserId) as BaseUser;
				// A refused or never-connected session has UserId Guid.Empty and finds no user. A
				// user already bound to a newer session is not disconnected by this older one
				// closing.
				if(user != null && user.Session == session)
				{
					container.Disconnect(session.UserId);
				}
			}
		}

		private void OnMessageSent(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;
			TcpSession session = null;

			if(message.Type == MessageTypes.Document || message.Type == MessageTypes.Error)
			{
				lock(answering) answering.TryGetValue(message.CorrelationId, out session);
			}
			if(session != null)
			{
				if(message.Code == 50 && message.Type == MessageTypes.Document)
				{
					// Connected: the user is reached through this session from now on.
					BaseUser user = (BaseUser)UserDirectory.GetUserById(message.DestinationId);
					user.Session = session;
					session.UserId = user.UserId;
					session.SessionName = user.Username;
				}
				session.SendMessage(message);
				return;
			}

			// Events, data and late answers go through the destination user's own session.
			IUser destination = UserDirectory.GetUserById(message.DestinationId);
			if(destination != null)
			{
				destination.SendMessage(message);
			}
			else
			{
				logger.DebugFormat("Message {0} {1} to the unknown user {2} dropped", message.Type, message.Code, message.DestinationId);
			}
		}
	}
}
