using System;

namespace VelveMex.CommunicationLayer.Server
{
	/// <summary>
	/// Concrete class of BaseChannelContainer which contains channels and users.
	/// It's responsible to route received messages to the right destinations specified in the input message.
	/// It also creates event-messages and disperse them to the right recipients.
	/// </summary>
	public class ServerChannelContainer : BaseChannelContainer
	{
		public ServerChannelContainer():base()
		{
		}

		/// <summary>
		/// Connects a User to this container and logs on at the same time.
		/// </summary>
		public override void Connect(Guid userId, string username, string password)
		{
			Connect(userId, username, password, null);
		}
		/// <summary>
		/// Connects a User to this container and logs on at the same time.
		/// </summary>
		public override void Connect(Guid userId, string username)
		{
			Connect(userId, username, string.Empty);
		}
		/// <summary>
		/// Connects a User to this container and logs on at the same time.
		/// </summary>
		public override void Connect(Guid userId)
		{
			Connect(userId, string.Empty, string.Empty);
		}
		/// <summary>
		/// Sends a copy of the message to every connected user.
		/// </summary>
		public void SendMessageToAll(IMessage message)
		{
			UserCollection usersCollection = UserDirectory.GetUsers();

			lock(usersCollection.SyncRoot)
			{
				IMessage messageCopy;
				
				foreach(IUser fromUser in usersCollection)
				{					
					if(fromUser.UserId != Guid.Empty)
					{			
						messageCopy = new Message(message.Type,message.Code);
						messageCopy.CorrelationId = message.CorrelationId;
						messageCopy.SenderId = message.SenderId;
						messageCopy.DestinationId = fromUser.UserId;
						messageCopy.ContainerId = message.ContainerId;
						messageCopy.Body = message.Body;
						// NOTE:
						// The original message may contain data for another remote entity.
						// If we sent the original message to different users we may overwrite the data
						// in the original this is why we have to create a copy for each target.
						SendSystemMessage(messageCopy);
					}											
				}
			}
		}
		
		/// <summary>
		/// Disconnects a user from this container and logs off at the same time.
		/// </summary>
		public override void Disconnect(Guid userId)
		{	
			logger.WarnFormat("Disconnecting user {0}", userId);
			
			Disconnect(userId, null);
		}	
		
		protected override void ProcessCommandMessage(IMessage message)
		{
			IMessage responseMessage = null;
			Guid userId = Guid.Empty;
			string username = string.Empty;
			string password = string.Empty;
			int commandCode = message.Code;
			Guid channelId = Guid.Empty;
			string channelName = string.Empty;
			bool done = false;
			bool isAdmin = false;

			switch(commandCode)
			{
				case 50:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageConnect(message, out userId, out username, out password);
					Connect(userId, username, password, message);				
					break;
				}				
				case 51:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageDisconnect(message, out userId, out username, out done, out isAdmin);
					Disconnect(userId, message);				
					break;
				}
				case 55:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageCreateChannel(message, out channelName);
					CreateChannel(channelName, message);				
					break;
				}				
				case 56:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageDestroyChannel(message, out channelId);
					DestroyChannel(channelId, message);				
					break;
				}				
				case 57:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageGetChannels(message);
					responseMessage = messageFactory.CreateResponseMessageGetChannels(message, this.channels);
					SendSystemMessage(responseMessage);				
					break;
				}
				case 58:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageGetChannelById(message, out channelId);
					IChannel requestedChannel = GetChannelById(channelId);
					responseMessage = messageFactory.CreateResponseMessageGetChannelById(message, requestedChannel);
					SendSystemMessage(responseMessage);
					break;
				}
				case 52:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageGetUsers(message);
					responseMessage = messageFactory.CreateResponseMessageGetUsers(message, this.Users);
					SendSystemMessage(responseMessage);		
					break;
				}
				case 53:
				{
					CommProtocolMessageInterpreter.ParseCommandMessageGetUserById(message, out userId);
					IUser requestedUser = GetUserById(userId);
					responseMessage = messageFactory.CreateResponseMessageGetUserById(message, requestedUser);
					SendSystemMessage(responseMessage);
					break;
				}
				case 54:
				{					
					CommProtocolMessageInterpreter.ParseCommandMessageIsUserOnline(message, out userId);
					bool userOnline = IsUserConnected(userId);					
					responseMessage = messageFactory.CreateResponseMessageIsUserOnline(message, userOnline);
					SendSystemMessage(responseMessage);
					break;
				}				
				// Client asks for the match it lost while in progress; the server must respond.
				case 69:
				{
					string username_in_command;
					CommProtocolMessageInterpreter.ParseCommandMessageLeavedMatch(message, out username_in_command);
					int lostPosition = 0;
					Guid IDMatch=GetLeavedMatch(username_in_command, out lostPosition);
					responseMessage = messageFactory.CreateResponseMessageLeavedMatch(message, IDMatch, lostPosition);
					SendSystemMessage(responseMessage);
					
					break;
				}
				// Client asks for the tournament status and optionally starts it; the server must respond.
				case 70:
				{
					bool start=false;
					int status =0,torneoID=0,IDTurno=0;
					string metaDataTorneo="";
					string username_in_command;
					CommProtocolMessageInterpreter.ParseCommandMessageGetStatusTorneoAndStart(message, out username_in_command, out start,out torneoID);
		
                    status=GetTorneoStatusAndStart(username_in_command, start, torneoID, out IDTurno, out metaDataTorneo);
					responseMessage = messageFactory.CreateResponseMessageGetStatusTorneoAndStart(message, status, torneoID, IDTurno, metaDataTorneo);
                    SendSystemMessage(responseMessage);
					
					break;
				}
				
				default:
				{
					
					//Handle some messages in the base.
					base.ProcessCommandMessage(message);
					
					break;
				}	
				
			}
		}
		
		private void Connect(Guid userId, string username, string password, IMessage sourceMessage)
		{					
			bool alreadyExistsUser = UserDirectory.ContainsUser(userId) || UserDirectory.ContainsUser(username);
			
			if(!alreadyExistsUser)
			{					
				UserEventArgs userEventArgs = new UserEventArgs(userId, username, password);
				this.OnUserConnecting(userEventArgs);
				
				if(!userEventArgs.Cancel)
				{
					ServerUser newServerUser = new ServerUser(userId, userEventArgs.Username, userEventArgs.IsAdmin, userEventArgs.IsHiddenObserver, userEventArgs.Role);
					UserDirectory.AddUser(newServerUser);
					
					if(sourceMessage != null)
					{
						IMessage messageConnect = this.messageFactory.CreateResponseMessageConnect(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok);
						
						this.SendSystemMessage(messageConnect);						
						
						logger.WarnFormat("Response message connect ok sent to user {0} {1}", userId, username);
					}
					
					IMessage messageUserConnectedEvent = null;

					if(userEventArgs.UserMetadata.Length > 0)
					{
						messageUserConnectedEvent = this.messageFactory.CreateEventMessageUserConnected(newServerUser.UserId, 
							newServerUser.Username,
							userEventArgs.UserMetadata, 
							newServerUser.IsAdmin, 
							newServerUser.IsHiddenObserver);
					}
					else
					{
						messageUserConnectedEvent = this.messageFactory.CreateEventMessageUserConnected(newServerUser.UserId, 
							newServerUser.Username,
							newServerUser.IsAdmin, 
							newServerUser.IsHiddenObserver,
							newServerUser.Role);
					}
						
					this.SendMessageToAll(messageUserConnectedEvent);						
					
					UserEventArgs userConnectedEventArgs = new UserEventArgs(newServerUser);
					this.OnUserConnected(userConnectedEventArgs);
				}
				else
				{
					// Devices whose clock is not synchronized with the server get a dedicated error.
					if(userEventArgs.Reason == CommProtocolStatusCodes.OutTimeRange)
					{
						if(sourceMessage != null)
						{
							IMessage messageConnect = this.messageFactory.CreateResponseMessageConnect(sourceMessage, MessageTypes.Error, (int)CommProtocolStatusCodes.OutTimeRange);
						
							this.SendSystemMessage(messageConnect);						
							
							logger.WarnFormat("Response not valid time range {0} {1}", userId, username);
						}						
					}
					else
					{
						if(sourceMessage != null)
						{
							IMessage messageConnect = this.messageFactory.CreateResponseMessageConnect(sourceMessage, MessageTypes.Error, (int)CommProtocolStatusCodes.InvalidCredentials);
						
							this.SendSystemMessage(messageConnect);						
							
							logger.WarnFormat("Response message invalid credentials sent to user {0} {1}", userId, username);
							
						}						
					}
				}
			}
			else
			{
				if(sourceMessage != null)
				{
					IMessage messageConnect = this.messageFactory.CreateResponseMessageConnect(sourceMessage, MessageTypes.Error, (int)CommProtocolStatusCodes.AlreadyConnected);
					
					this.SendSystemMessage(messageConnect);						
					
					logger.WarnFormat("Response message already connected sent to user {0} {1}", userId, username);
				}
			}
		}

		/// <summary>
		/// Creates a new channel and assigns it with the specified name. After creation the channel is advertised.
		/// </summary>
		private Guid CreateChannel(string channelName, IMessage sourceMessage)
		{			
			Guid channelId = Guid.NewGuid();
			
			ServerChannel newChannel = new ServerChannel(channelId, channelName);				
			newChannel.Initialize();

			this.channels.AddChannel(newChannel);

			if(sourceMessage != null)
			{
				IMessage messageDocument = this.messageFactory.CreateResponseMessageCreateChannel(sourceMessage, channelId);

				this.SendSystemMessage(messageDocument);					
			}			
			
			IMessage messageChannelCreatedEvent = this.messageFactory.CreateEventMessageChannelCreated(channelId, channelName);
			this.SendMessageToAll(messageChannelCreatedEvent);					

			ChannelEventArgs channelEventArgs = new ChannelEventArgs(channelId, channelName);			
			this.OnChannelCreated(channelEventArgs);
					
			return channelId;
		}

		/// <summary>
		/// Destroys the specified channel. After destruction the removal is advertised.
		/// </summary>
		private void DestroyChannel(Guid channelId, IMessage sourceMessage)
		{			
			IChannel channelToBeRemoved = this.channels.GetChannelById(channelId);
			string channelName = channelToBeRemoved.ChannelName;			
			this.channels.RemoveChannel(channelId);
			channelToBeRemoved.Destroy();
			
			if(sourceMessage != null)
			{
				IMessage messageDocument = this.messageFactory.CreateResponseMessageDestroyChannel(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok);

				this.SendSystemMessage(messageDocument);					
			}						
			
			IMessage messageChannelDestroyedEvent = this.messageFactory.CreateEventMessageChannelDestroyed(channelId, channelName);
			this.SendMessageToAll(messageChannelDestroyedEvent);					

			ChannelEventArgs channelEventArgs = new ChannelEventArgs(channelId, channelName);
			this.OnChannelDestroyed(channelEventArgs);
		}
		
		private void Disconnect(Guid userId, IMessage sourceMessage)
		{
			if(UserDirectory.ContainsUser(userId))
			{
				IUser userToBeRemoved = UserDirectory.GetUserById(userId);
				string userName = userToBeRemoved.Username;
			
				try
				{
					foreach(ServerChannel channel in this.channels)
					{
						if(channel.IsUserInChannel(userId))
						{
							channel.LeaveChannel(userId);
						}
					}				
				}
				catch(Exception e)
				{
					logger.Error("An error occurred while removing user from channels ", e);
				}
				finally
				{
					try 
					{
						if(sourceMessage != null)
						{
							IMessage messageReplyDisconnect = this.messageFactory.CreateResponseMessageDisconnect(sourceMessage, 
								MessageTypes.Document, 
								(int)CommProtocolStatusCodes.Ok);

							this.SendSystemMessage(messageReplyDisconnect);					
						}
					}
					catch(Exception e)
					{
						logger.Error("An error occurred while sending notify to user ", e);
					}
					finally
					{
						UserDirectory.RemoveUser(userId);
						

						IMessage messageUserDisconnectedEvent = this.messageFactory.CreateEventMessageUserDisconnected(userId, userName);
						this.SendMessageToAll(messageUserDisconnectedEvent);										
						
						UserEventArgs userDisconnectedEventArgs = new UserEventArgs(userId, userName, false, false);
						this.OnUserDisconnected(userDisconnectedEventArgs);				
					}
				}
			}
		}		
		
		public override ChannelCollection GetChannels()
		{
			return this.channels;
		}
		
		public override IChannel GetChannelById(Guid channelId)
		{
			return this.channels.GetChannelById(channelId);
		}
			
		public override UserCollection GetUsers()
		{
			return UserDirectory.GetUsers();
		}
	
		public override IUser GetUserById(Guid userId)
		{
			return UserDirectory.GetUserById(userId);
		}

		public override Guid CreateChannel(string channelName)
		{
			return CreateChannel(channelName, null);
		}

		public override void DestroyChannel(Guid channelId)
		{
			DestroyChannel(channelId, null);
		}

		public override bool IsUserConnected(Guid userId)
		{
			return UserDirectory.ContainsUser(userId);
		}		
				
		/// <summary>
		/// Raises the UserConnecting event.
		/// </summary>
		protected virtual void OnUserConnecting(UserEventArgs e)
		{
			if(UserConnecting != null)
			{
				UserConnecting(this, e);
			}
		}
		
		/// <summary>
		/// Raises the LeavedMatch event.
		/// </summary>
		protected virtual void LeavedMatchEvent(LeavedMatchEventArgs e)
		{
			if(LeavedMatch != null)
			{
				LeavedMatch(this, e);
			}
		}
		
		/// <summary>
		/// Asks the LeavedMatch handlers for the match the user left and the position lost.
		/// </summary>
		public Guid GetLeavedMatch(string Username, out int  LostPosition)
		{			
			LeavedMatchEventArgs leavedMatchEventArgs = new LeavedMatchEventArgs();
			leavedMatchEventArgs.Username=Username;
			LeavedMatchEvent(leavedMatchEventArgs);
			LostPosition=leavedMatchEventArgs.Position;
			return leavedMatchEventArgs.MatchGuid;
		}

		/// <summary>
		/// Asks the GetTorneoStatus handlers for the tournament status, optionally starting it.
		/// </summary>
		public int GetTorneoStatusAndStart(string Username, bool start, int torneoID, out int turnoID, out string metadata)
		{			
			TorneoStatusEventArgs torneoStatusEventArgs = new TorneoStatusEventArgs();
			torneoStatusEventArgs.Username=Username;
			torneoStatusEventArgs.Start=start;
			torneoStatusEventArgs.TorneoID=torneoID;
			GetTorneoStatusAndStartEvent(torneoStatusEventArgs);
			turnoID=torneoStatusEventArgs.TurnoID;
			metadata=torneoStatusEventArgs.Metadata;		
			return torneoStatusEventArgs.Stato;
		}
		/// <summary>
		/// Raises the GetTorneoStatus event.
		/// </summary>
		
		protected virtual void GetTorneoStatusAndStartEvent(TorneoStatusEventArgs e)
		{
			if(GetTorneoStatus != null)
			{
				GetTorneoStatus(this, e);
			}
		}
		/// <summary>
		/// Event raised when a client requests the tournament status.
		/// </summary>
		public event TorneoStatusEventHandler GetTorneoStatus;
		/// <summary>
		/// Event raised when a user is connecting, before it is accepted.
		/// </summary>
		public event UserEventHandler UserConnecting;

		/// <summary>
		/// Event raised when a client asks for a match in progress it lost.
		/// </summary>
		public event LeavedMatchEventHandler LeavedMatch;
	}
}
