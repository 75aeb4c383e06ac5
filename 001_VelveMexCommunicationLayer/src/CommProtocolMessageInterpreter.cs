/*
 * Parses message bodies back into values, following the factory's layout element by element. Every
 * parser first checks the root element's name and throws FormatException on a mismatch, and
 * XElement.Parse throws XmlException on malformed text. Attributes are read with LINQ to XML's
 * explicit casts. A missing attribute makes a Guid, bool or int cast throw, while text attributes
 * fall back to an empty string.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// Reads the bodies written by CommProtocolMessageFactory.
	/// </summary>
	public static class CommProtocolMessageInterpreter
	{
		private static XElement Read(IMessage message, string name)
		{
			XElement body = XElement.Parse(message.Body);
			// Only the local name is compared, so an element of the same name in a namespace also
			// passes.
			if(body.Name.LocalName != name)
			{
				throw new FormatException(string.Format("Message {0} {1}: <{2}> expected, <{3}> found", message.Type, message.Code, name, body.Name.LocalName));
			}
			return body;
		}

		private static string Text(XElement e, string name)
		{
			// A missing attribute gives an empty string, never null.
			return (string)e.Attribute(name) ?? string.Empty;
		}

		private static BaseUser ReadUser(XElement e)
		{
			// A missing role means UserRole.User; an unknown role name makes Enum.Parse throw
			// ArgumentException.
			XAttribute role = e.Attribute("role");
			BaseUser user = new BaseUser((Guid)e.Attribute("id"), Text(e, "username"), (bool)e.Attribute("isAdmin"), (bool)e.Attribute("isHiddenObserver"),
				role == null ? UserRole.User : (UserRole)Enum.Parse(typeof(UserRole), role.Value));
			// Empty unless the body carried metadata, which only the userConnected event written
			// with metadata does.
			user.Metadata = Text(e, "metadata");
			return user;
		}

		// Commands
		public static void ParseCommandMessageConnect(IMessage message, out Guid userId, out string username, out string password)
		{
			XElement e = Read(message, "connect");
			userId = (Guid)e.Attribute("userId");
			username = Text(e, "username");
			password = Text(e, "password");
		}

		public static void ParseCommandMessageDisconnect(IMessage message, out Guid userId, out string username, out bool done, out bool isAdmin)
		{
			XElement e = Read(message, "disconnect");
			userId = (Guid)e.Attribute("userId");
			username = Text(e, "username");
			done = (bool)e.Attribute("done");
			isAdmin = (bool)e.Attribute("isAdmin");
		}

		public static void ParseCommandMessageGetUsers(IMessage message)
		{
			Read(message, "getUsers");
		}

		public static void ParseCommandMessageGetUserById(IMessage message, out Guid userId)
		{
			userId = (Guid)Read(message, "getUserById").Attribute("userId");
		}

		public static void ParseCommandMessageIsUserOnline(IMessage message, out Guid userId)
		{
			userId = (Guid)Read(message, "isUserOnline").Attribute("userId");
		}

		public static void ParseCommandMessageCreateChannel(IMessage message, out string channelName)
		{
			channelName = Text(Read(message, "createChannel"), "channelName");
		}

		public static void ParseCommandMessageDestroyChannel(IMessage message, out Guid channelId)
		{
			channelId = (Guid)Read(message, "destroyChannel").Attribute("channelId");
		}

		public static void ParseCommandMessageGetChannels(IMessage message)
		{
			Read(message, "getChannels");
		}

		public static void ParseCommandMessageGetChannelById(IMessage message, out Guid channelId)
		{
			channelId = (Guid)Read(message, "getChannelById").Attribute("channelId");
		}

		public static void ParseCommandMessageJoinChannel(IMessage message, out Guid channelId)
		{
			// The empty body only confirms the command; the channel id comes from ContainerId.
			Read(message, "joinChannel");
			channelId = message.ContainerId;
		}

		public static void ParseCommandMessageLeaveChannel(IMessage message, out Guid channelId)
		{
			Read(message, "leaveChannel");
			channelId = message.ContainerId;
		}

		public static void ParseCommandMessageLeavedMatch(IMessage message, out string username)
		{
			username = Text(Read(message, "leavedMatch"), "username");
		}

		public static void ParseCommandMessageGetStatusTorneoAndStart(IMessage message, out string username, out bool start, out int torneoID)
		{
			XElement e = Read(message, "torneoStatus");
			username = Text(e, "username");
			start = (bool)e.Attribute("start");
			torneoID = (int)e.Attribute("torneoId");
		}

		// Responses
		public static int ParseResponseStatus(IMessage message)
		{
			// The client uses this on Error answers to build a CommProtocolException.
			return (int)Read(message, "response").Attribute("status");
		}

		public static void ParseResponseMessageCreateChannel(IMessage message, out Guid channelId)
		{
			// The status isn't checked, since Request has already turned Error answers into
			// exceptions.
			channelId = (Guid)Read(message, "response").Attribute("channelId");
		}

		public static UserCollection ParseResponseMessageGetUsers(IMessage message)
		{
			UserCollection users = new UserCollection();
			// Child elements other than user are ignored, and an answer with no users gives an
			// empty collection.
			foreach(XElement e in Read(message, "response").Elements("user"))
			{
				users.AddUser(ReadUser(e));
			}
			return users;
		}

		public static IUser ParseResponseMessageGetUserById(IMessage message)
		{
			XElement e = Read(message, "response").Element("user");
			// Null when the answer has no user element.
			return e == null ? null : ReadUser(e);
		}

		public static bool ParseResponseMessageIsUserOnline(IMessage message)
		{
			return (bool)Read(message, "response").Attribute("online");
		}

		/// <summary>
		/// The channels of the answer to 57 or 58, by id.
		/// </summary>
		public static IDictionary<Guid, string> ParseResponseMessageGetChannels(IMessage message)
		{
			Dictionary<Guid, string> channels = new Dictionary<Guid, string>();
			foreach(XElement e in Read(message, "response").Elements("channel"))
			{
				// The indexer assignment means a repeated id keeps the last name instead of
				// throwing.
				channels[(Guid)e.Attribute("id")] = Text(e, "name");
			}
			return channels;
		}

		public static void ParseResponseMessageLeavedMatch(IMessage message, out Guid matchId, out int lostPosition)
		{
			XElement e = Read(message, "response");
			matchId = (Guid)e.Attribute("matchId");
			lostPosition = (int)e.Attribute("position");
		}

		public static void ParseResponseMessageGetStatusTorneoAndStart(IMessage message, out int status, out int torneoID, out int turnoID, out string metadata)
		{
			XElement e = Read(message, "response");
			// Reads "stato", matching the factory, not the response's "status".
			status = (int)e.Attribute("stato");
			torneoID = (int)e.Attribute("torneoId");
			turnoID = (int)e.Attribute("turnoId");
			metadata = Text(e, "metadata");
		}

		// Events
		public static BaseUser ParseEventMessageUserConnected(IMessage message)
		{
			return ReadUser(Read(message, "userConnected"));
		}

		public static void ParseEventMessageUserDisconnected(IMessage message, out Guid userId, out string username)
		{
			XElement e = Read(message, "userDisconnected");
			userId = (Guid)e.Attribute("id");
			username = Text(e, "username");
		}

		public static void ParseEventMessageChannelCreated(IMessage message, out Guid channelId, out string channelName)
		{
			XElement e = Read(message, "channelCreated");
			channelId = (Guid)e.Attribute("id");
			channelName = Text(e, "name");
		}

		public static void ParseEventMessageChannelDestroyed(IMessage message, out Guid channelId, out string channelName)
		{
			XElement e = Read(message, "channelDestroyed");
			channelId = (Guid)e.Attribute("id");
			channelName = Text(e, "name");
		}

		public static BaseUser ParseEventMessageUserJoinedChannel(IMessage message)
		{
			// Reads the nested user element, unlike the other events, whose fields sit on the
			// root.
			return ReadUser(Read(message, "userJoinedChannel").Element("user"));
		}

		public static void ParseEventMessageUserLeftChannel(IMessage message, out Guid userId, out string username)
		{
			XElement e = Read(message, "userLeftChannel");
			userId = (Guid)e.Attribute("id");
			username = Text(e, "username");
		}
	}
}
