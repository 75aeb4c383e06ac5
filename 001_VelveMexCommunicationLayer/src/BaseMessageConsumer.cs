using System;
using log4net;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// Takes the received messages: commands go to ProcessCommandMessage, data messages are routed.
	/// Outgoing messages are handed to the transport through the MessageSent event.
	/// </summary>
	public abstract class BaseMessageConsumer
	{
		protected ILog logger;
		private Guid consumerId;
		private CommProtocolMessageFactory responseFactory = new CommProtocolMessageFactory();

		protected BaseMessageConsumer(Guid consumerId)
		{
			this.consumerId = consumerId;
			logger = LogManager.GetLogger(GetType());
		}

		public Guid ConsumerId{get{return consumerId;}}

		/// <summary>
		/// The entry of every received message.
		/// </summary>
		public virtual void ReceiveMessage(IMessage message)
		{
			switch(message.Type)
			{
				case MessageTypes.Command:
				{
					try
					{
						ProcessCommandMessage(message);
					}
					catch(Exception e)
					{
						logger.Error(string.Format("Command {0} from {1} failed", message.Code, message.SenderId), e);
						SendSystemMessage(responseFactory.CreateResponseMessage(message, MessageTypes.Error, (int)CommProtocolStatusCodes.InternalError));
					}
					break;
				}
				case MessageTypes.Data:
				{
					OnDataMessageReceived(new MessageEventArgs(message));
					SendDataMessage(message);
					break;
				}
				default:
				{
					logger.WarnFormat("Message {0} {1} from {2} not expected here", message.Type, message.Code, message.SenderId);
					break;
				}
			}
		}

		/// <summary>
		/// Handles the commands the container leaves: joining and leaving a channel; any other code is answered with an error.
		/// </summary>
		protected virtual void ProcessCommandMessage(IMessage message)
		{
			Guid channelId;
			IChannel channel;
			IUser user = UserDirectory.GetUserById(message.SenderId);

			switch(message.Code)
			{
				case 59:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageJoinChannel(message, out channelId);
					channel = FindChannel(message, channelId, user);
					if(channel == null) break;
					channel.JoinChannel(user);
					SendSystemMessage(responseFactory.CreateResponseMessageGetUsers(message, channel.Users));
					break;
				}
				case 60:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageLeaveChannel(message, out channelId);
					channel = FindChannel(message, channelId, user);
					if(channel == null) break;
					channel.LeaveChannel(user.UserId);
					SendSystemMessage(responseFactory.CreateResponseMessage(message, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok));
					break;
				}
				default:
				{
					logger.WarnFormat("Command {0} from {1} not known", message.Code, message.SenderId);
					SendSystemMessage(responseFactory.CreateResponseMessage(message, MessageTypes.Error, (int)CommProtocolStatusCodes.NotImplemented));
					break;
				}
			}
		}

		/// <summary>
		/// The channel a connected user's command names; otherwise the command is answered 404 and null returned.
		/// </summary>
		private IChannel FindChannel(IMessage message, Guid channelId, IUser user)
		{
			IChannel channel = user == null ? null : ((IChannelContainer)this).GetChannelById(channelId);
			if(channel == null)
			{
				SendSystemMessage(responseFactory.CreateResponseMessage(message, MessageTypes.Error, (int)CommProtocolStatusCodes.NotFound));
			}
			return channel;
		}

		/// <summary>
		/// Routes a data message: to the users of its channel (ContainerId), to every user (Message.Everyone)
		/// or to one user (DestinationId). A message addressed to this consumer stays here.
		/// </summary>
		public virtual void SendDataMessage(IMessage message)
		{
			IChannelContainer container = (IChannelContainer)this;

			if(message.ContainerId != Guid.Empty)
			{
				IChannel channel = container.GetChannelById(message.ContainerId);
				if(channel != null)
				{
					channel.SendMessage(message);
				}
				else
				{
					logger.WarnFormat("Data message to the unknown channel {0} dropped", message.ContainerId);
				}
			}
			else if(message.DestinationId == Message.Everyone)
			{
				UserCollection users = container.GetUsers();
				lock(users.SyncRoot)
				{
					foreach(IUser user in users)
					{
						SendSystemMessage(Message.Copy(message, user.UserId));
					}
				}
			}
			else if(message.DestinationId != consumerId)
			{
				SendSystemMessage(message);
			}
		}

		/// <summary>
		/// Hands an outgoing message to the transport.
		/// </summary>
		public virtual void SendSystemMessage(IMessage message)
		{
			MessageEventHandler handler = MessageSent;

			if(handler != null)
			{
				handler(this, new MessageEventArgs(message));
			}
			else
			{
				logger.WarnFormat("No transport: message {0} {1} to {2} dropped", message.Type, message.Code, message.DestinationId);
			}
		}

		protected virtual void OnDataMessageReceived(MessageEventArgs e)
		{
			if(DataMessageReceived != null)
			{
				DataMessageReceived(this, e);
			}
		}

		/// <summary>
		/// Raised for every outgoing message: the transport writes it to its destination.
		/// </summary>
		public event MessageEventHandler MessageSent;

		/// <summary>
		/// Raised for every data message received.
		/// </summary>
		public event MessageEventHandler DataMessageReceived;
	}
}
