using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using log4net;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// One TCP connection carrying messages, each written as its XML form with a length prefix.
	/// A background thread reads the messages and hands them on.
	/// </summary>
	internal class TcpSession : ISession
	{
		private static readonly ILog logger = LogManager.GetLogger(typeof(TcpSession));
		private TcpClient client;
		private BinaryReader reader;
		private BinaryWriter writer;
		private Guid sessionId = Guid.NewGuid();

		public TcpSession(TcpClient client)
		{
			this.client = client;
			NetworkStream stream = client.GetStream();
			reader = new BinaryReader(stream, Encoding.UTF8);
			writer = new BinaryWriter(stream, Encoding.UTF8);
			SessionName = string.Empty;
		}

		public Guid SessionId{get{return sessionId;}}
		/// <summary>
		/// The name of the user connected through this session.
		/// </summary>
		public string SessionName{get;set;}
		public Guid UserId{get;set;}

		public void Start(Action<TcpSession, IMessage> received, Action<TcpSession> closed)
		{
			Thread thread = new Thread(delegate() { Run(received, closed); });
			thread.IsBackground = true;
			thread.Name = "TcpSession " + sessionId;
			thread.Start();
		}

		private void Run(Action<TcpSession, IMessage> received, Action<TcpSession> closed)
		{
			while(true)
			{
				string xml;
				try
				{
					xml = reader.ReadString();
				}
				catch(Exception e)
				{
					if(!(e is IOException || e is ObjectDisposedException))
					{
						logger.Error("Session " + SessionName + " read failed", e);
					}
					break;
				}
				try
				{
					received(this, Message.FromXml(xml));
				}
				catch(Exception e)
				{
					logger.Error("Session " + SessionName + " could not handle a message", e);
				}
			}
			Close();
			closed(this);
		}

		/// <summary>
		/// Writes a message; a connection that fails is closed.
		/// </summary>
		public void SendMessage(IMessage message)
		{
			try
			{
				lock(writer)
				{
					writer.Write(Message.ToXml(message));
					writer.Flush();
				}
			}
			catch(Exception e)
			{
				logger.Warn("Session " + SessionName + " write failed: " + e.Message);
				Close();
			}
		}

		public void Close()
		{
			client.Close();
		}
	}
}
