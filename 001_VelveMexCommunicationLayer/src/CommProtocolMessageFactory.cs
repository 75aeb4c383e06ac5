/*
 * Builds the protocol's messages with LINQ to XML, each body being one unformatted element. A
 * command carries its arguments as attributes of an element named after the command; an answer is
 * a response element with a status attribute and optional content; an event is an element named
 * after the event. Codes 50 to 60 are shared by a command and the event it causes, while 69 and 70
 * are used only for commands. CreateResponseMessage copies the command's code, container and
 * correlation id and addresses the answer to the sender, which lets the client match answers to
 * waiting requests.
 */
using System;
using System.Xml.Linq;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// Writes the messages of the communication protocol. Each body is one XML element:
	/// a command is named after it, an answer is &lt;response status="..."&gt;, an event is named after it.
	/// </summary>
	public class CommProtocolMessageFactory
	{
		/// <summary>
		/// DisableFormatting keeps the body on one line with no indentation whitespace. The params
		/// content lets attributes, child elements, arrays of them and nulls be passed together;
		/// XElement flattens arrays and skips nulls.
		/// </summary>
		private static string Xml(string name, params object[] content)
		{
			return new XElement(name, content).ToString(SaveOptions.DisableFormatting);
		}

		private static IMessage Command(int code, Guid senderId, Guid containerId, string name, params object[] content)
		{
			// The destination is Guid.Empty. The receiver goes by the sender and, for 59 and 60,
			// by the channel in containerId.
			return new Message(MessageTypes.Command, code, senderId, Guid.Empty, containerId, Xml(name, content));
		}

		private static IMessage Event(int code, Guid containerId, string name, params object[] content)
		{
			// Events have an empty sender and destination; only containerId, which 59 and 60 use,
			// names a target.
			return new Message(MessageTypes.Event, code, Guid.Empty, Guid.Empty, containerId, Xml(name, content));
		}

		private static XElement UserElement(string name, Guid userId, string username, bool isAdmin, bool isHiddenObserver, object role, string metadata)
		{
			// A null username becomes empty. Null role or metadata is left out, because XElement
			// ignores null content. Example: role null and metadata "m" give id, username,
			// isAdmin, isHiddenObserver and metadata attributes, and no role.
			return new XElement(name, new XAttribute("id", userId), new XAttribute("username", username ?? string.Empty),
				new XAttribute("isAdmin", isAdmin), new XAttribute("isHiddenObserver", isHiddenObserver),
				role == null ? null : new XAttribute("role", role), metadata == null ? null : new XAttribute("metadata", metadata));
		}

		private static XElement UserElement(IUser user)
		{
			// Metadata is never written here, so the users in getUsers, getUserById and
			// userJoinedChannel bodies have none.
			return UserElement("user", user.UserId, user.Username, user.IsAdmin, user.IsHiddenObserver, user.Role, null);
		}

		private static XElement ChannelElement(IChannel channel)
		{
			return new XElement("channel", new XAttribute("id", channel.ChannelId), new XAttribute("name", channel.ChannelName));
		}

		/// <summary>
		/// An answer to a command: it goes back to the sender with the command's correlation id.
		/// </summary>
		public IMessage CreateResponseMessage(IMessage sourceMessage, MessageTypes type, int statusCode, params object[] content)
		{
			// Sender empty, destination set to the command's sender, with the same code and
			// container. The status attribute comes first, then the content; with status s and no
			// content the body is <response status="s" />.
			Message response = new Message(type, sourceMessage.Code, Guid.Empty, sourceMessage.SenderId, sourceMessage.ContainerId,
				Xml("response", new XAttribute("status", statusCode), content));
			// Copied so the client's Request can find the waiting call by this id.
			response.CorrelationId = sourceMessage.CorrelationId;
			return response;
		}

		// Commands
		public IMessage CreateCommandMessageConnect(Guid userId, string username, string password)
		{
			// A null username or password is written as empty. The userId goes in the body as well
			// as in the sender.
			return Command(50, userId, Guid.Empty, "connect", new XAttribute("userId", userId),
				new XAttribute("username", username ?? string.Empty), new XAttribute("password", password ?? string.Empty));
		}

		public IMessage CreateCommandMessageDisconnect(Guid userId, string username, bool done, bool isAdmin)
		{
			return Command(51, userId, Guid.Empty, "disconnect", new XAttribute("userId", userId),
				new XAttribute("username", username ?? string.Empty), new XAttribute("done", done), new XAttribute("isAdmin", isAdmin));
		}

		public IMessage CreateCommandMessageGetUsers(Guid senderId)
		{
			return Command(52, senderId, Guid.Empty, "getUsers");
		}

		public IMessage CreateCommandMessageGetUserById(Guid senderId, Guid userId)
		{
			return Command(53, senderId, Guid.Empty, "getUserById", new XAttribute("userId", userId));
		}

		public IMessage CreateCommandMessageIsUserOnline(Guid senderId, Guid userId)
		{
			return Command(54, senderId, Guid.Empty, "isUserOnline", new XAttribute("userId", userId));
		}

		public IMessage CreateCommandMessageCreateChannel(Guid senderId, string channelName)
		{
			return Command(55, senderId, Guid.Empty, "createChannel", new XAttribute("channelName", channelName ?? string.Empty));
		}

		public IMessage CreateCommandMessageDestroyChannel(Guid senderId, Guid channelId)
		{
			return Command(56, senderId, Guid.Empty, "destroyChannel", new XAttribute("channelId", channelId));
		}

		public IMessage CreateCommandMessageGetChannels(Guid senderId)
		{
			return Command(57, senderId, Guid.Empty, "getChannels");
		}

		public IMessage CreateCommandMessageGetChannelById(Guid senderId, Guid channelId)
		{
			return Command(58, senderId, Guid.Empty, "getChannelById", new XAttribute("channelId", channelId));
		}

		public IMessage CreateCommandMessageJoinChannel(Guid senderId, Guid channelId)
		{
			// Join and leave put the channel in ContainerId with an empty element, and the
			// interpreter reads the id from there, not from the body.
			return Command(59, senderId, channelId, "joinChannel");
		}

		public IMessage CreateCommandMessageLeaveChannel(Guid senderId, Guid channelId)
		{
			return Command(60, senderId, channelId, "leaveChannel");
		}

		public IMessage CreateCommandMessageLeavedMatch(Guid senderId, string username)
		{
			return Command(69, senderId, Guid.Empty, "leavedMatch", new XAttribute("username", username ?? string.Empty));
		}

		public IMessage CreateCommandMessageGetStatusTorneoAndStart(Guid senderId, string username, bool start, int torneoID)
		{
			return Command(70, senderId, Guid.Empty, "torneoStatus", new XAttribute("username", username ?? string.Empty),
				new XAttribute("start", start), new XAttribute("torneoId", torneoID));
		}

		// Responses
		public IMessage CreateResponseMessageConnect(IMessage sourceMessage, MessageTypes type, int statusCode)
		{
			return CreateResponseMessage(sourceMessage, type, statusCode);
		}

		public IMessage CreateResponseMessageDisconnect(IMessage sourceMessage, MessageTypes type, int statusCode)
		{
			return CreateResponseMessage(sourceMessage, type, statusCode);
		}

		public IMessage CreateResponseMessageDestroyChannel(IMessage sourceMessage, MessageTypes type, int statusCode)
		{
			return CreateResponseMessage(sourceMessage, type, statusCode);
		}

		public IMessage CreateResponseMessageCreateChannel(IMessage sourceMessage, Guid channelId)
		{
			// The client reads channelId from this answer and adds the channel locally.
			return CreateResponseMessage(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok, new XAttribute("channelId", channelId));
		}

		public IMessage CreateResponseMessageGetUsers(IMessage sourceMessage, UserCollection users)
		{
			XElement[] elements;
			// Copied under the collection's lock, so a user joining or leaving can't change Count
			// or the set of users during the loop.
			lock(users.SyncRoot)
			{
				elements = new XElement[users.Count];
				int i = 0;
				foreach(IUser user in users)
				{
					elements[i++] = UserElement(user);
				}
			}
			return CreateResponseMessage(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok, elements);
		}

		public IMessage CreateResponseMessageGetUserById(IMessage sourceMessage, IUser user)
		{
			if(user == null)
			{
				// A missing user becomes an Error answer with NotFound, which the client maps to
				// null.
				return CreateResponseMessage(sourceMessage, MessageTypes.Error, (int)CommProtocolStatusCodes.NotFound);
			}
			return CreateResponseMessage(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok, UserElement(user));
		}

		public IMessage CreateResponseMessageIsUserOnline(IMessage sourceMessage, bool online)
		{
			return CreateResponseMessage(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok, new XAttribute("online", online));
		}

		public IMessage CreateResponseMessageGetChannels(IMessage sourceMessage, ChannelCollection channels)
		{
			// ChannelCollection enumerates a snapshot, so no lock is needed here.
			System.Collections.ArrayList elements = new System.Collections.ArrayList();
			foreach(IChannel channel in channels)
			{
				elements.Add(ChannelElement(channel));
			}
			return CreateResponseMessage(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok, elements.ToArray());
		}

		public IMessage CreateResponseMessageGetChannelById(IMessage sourceMessage, IChannel channel)
		{
			if(channel == null)
			{
				return CreateResponseMessage(sourceMessage, MessageTypes.Error, (int)CommProtocolStatusCodes.NotFound);
			}
			return CreateResponseMessage(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok, ChannelElement(channel));
		}

		public IMessage CreateResponseMessageLeavedMatch(IMessage sourceMessage, Guid matchId, int lostPosition)
		{
			return CreateResponseMessage(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok, new XAttribute("matchId", matchId), new XAttribute("position", lostPosition));
		}

		public IMessage CreateResponseMessageGetStatusTorneoAndStart(IMessage sourceMessage, int status, int torneoID, int turnoID, string metadata)
		{
			// The status value goes in a "stato" attribute, separate from the response's own
			// "status"; the interpreter reads the same name.
			return CreateResponseMessage(sourceMessage, MessageTypes.Document, (int)CommProtocolStatusCodes.Ok, new XAttribute("stato", status),
				new XAttribute("torneoId", torneoID), new XAttribute("turnoId", turnoID), new XAttribute("metadata", metadata ?? string.Empty));
		}

		// Events
		public IMessage CreateEventMessageUserConnected(Guid userId, string username, string metadata, bool isAdmin, bool isHiddenObserver)
		{
			// This overload writes metadata and no role; the other writes a role and no metadata.
			// Reading them back, a missing role defaults to UserRole.User and missing metadata to
			// empty.
			return new Message(MessageTypes.Event, 50, Guid.Empty, Guid.Empty, Guid.Empty,
				UserElement("userConnected", userId, username, isAdmin, isHiddenObserver, null, metadata).ToString(SaveOptions.DisableFormatting));
		}

		public IMessage CreateEventMessageUserConnected(Guid userId, string username, bool isAdmin, bool isHiddenObserver, UserRole role)
		{
			return new Message(MessageTypes.Event, 50, Guid.Empty, Guid.Empty, Guid.Empty,
				UserElement("userConnected", userId, username, isAdmin, isHiddenObserver, role, null).ToString(SaveOptions.DisableFormatting));
		}

		public IMessage CreateEventMessageUserDisconnected(Guid userId, string username)
		{
			// Events without a channel use Guid.Empty as container.
			return Event(51, Guid.Empty, "userDisconnected", new XAttribute("id", userId), new XAttribute("username", username ?? string.Empty));
		}

		public IMessage CreateEventMessageChannelCreated(Guid channelId, string channelName)
		{
			return Event(55, Guid.Empty, "channelCreated", new XAttribute("id", channelId), new XAttribute("name", channelName ?? string.Empty));
		}

		public IMessage CreateEventMessageChannelDestroyed(Guid channelId, string channelName)
		{
			return Event(56, Guid.Empty, "channelDestroyed", new XAttribute("id", channelId), new XAttribute("name", channelName ?? string.Empty));
		}

		public IMessage CreateEventMessageUserJoinedChannel(Guid channelId, IUser user)
		{
			// The user is a child element, unlike the other events, whose data are attributes of
			// the event element.
			return Event(59, channelId, "userJoinedChannel", UserElement(user));
		}

		public IMessage CreateEventMessageUserLeftChannel(Guid channelId, Guid userId, string username)
		{
			return Event(60, channelId, "userLeftChannel", new XAttribute("id", userId), new XAttribute("username", username ?? string.Empty));
		}
	}
}
