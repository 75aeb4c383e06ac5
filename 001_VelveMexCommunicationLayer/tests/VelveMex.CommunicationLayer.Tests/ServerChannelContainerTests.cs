/*
 * Drives a ServerChannelContainer directly. The tests feed commands to ReceiveMessage and capture
 * every MessageSent in a Recorder, which also acts as each connected user's session, so channel
 * deliveries land in the same list. Answer finds a command's reply by correlation id, and To
 * filters captured messages by destination, type and code. Dispose empties the static
 * UserDirectory, the only state that survives from one test to the next. The last test runs the
 * same container behind a real ServerTransport on loopback, with two client containers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using VelveMex.CommunicationLayer;
using VelveMex.CommunicationLayer.Client;
using VelveMex.CommunicationLayer.Server;
using Xunit;

namespace VelveMex.CommunicationLayer.Tests
{
	/// <summary>
	/// xUnit builds a new instance, and so a new server and Recorder, for each test and calls
	/// Dispose after it.
	/// </summary>
	public class ServerChannelContainerTests : IDisposable
	{
		// Collects what the server hands to the transport and what channels deliver to users' sessions.
		class Recorder : ISession
		{
			/// <summary>
			/// Appends are locked because in the TCP test the container raises MessageSent on
			/// session reader threads.
			/// </summary>
			public List<IMessage> Messages = new List<IMessage>();
			public Guid SessionId { get { return Guid.Empty; } }
			public string SessionName { get { return "recorder"; } }
			public void SendMessage(IMessage message) { lock(Messages) Messages.Add(message); }
		}

		ServerChannelContainer server = new ServerChannelContainer();
		CommProtocolMessageFactory factory = new CommProtocolMessageFactory();
		Recorder sent = new Recorder();

		public ServerChannelContainerTests()
		{
			// Answers, events and forwarded data all land in the same list, in the order raised.
			server.MessageSent += (s, e) => sent.SendMessage(e.Message);
		}

		public void Dispose()
		{
			// Copies to a list first, since removing entries while enumerating the Hashtable's
			// values would throw.
			foreach(IUser user in UserDirectory.GetUsers().Cast<IUser>().ToList()) UserDirectory.RemoveUser(user.UserId);
		}

		/// <summary>
		/// Picks the latest non-command message with the command's correlation id. This only works
		/// if the container raises the answer before ReceiveMessage returns; if there is none, Last
		/// throws InvalidOperationException.
		/// </summary>
		IMessage Answer(IMessage command)
		{
			server.ReceiveMessage(command);
			return sent.Messages.Last(m => m.CorrelationId == command.CorrelationId && m.Type != MessageTypes.Command);
		}

		Guid Connect(string name)
		{
			Guid id = Guid.NewGuid();
			// A fresh id each call, so repeated names still give distinct users. The status must
			// be 200 before the Recorder is attached as the user's session.
			Assert.Equal(200, CommProtocolMessageInterpreter.ParseResponseStatus(Answer(factory.CreateCommandMessageConnect(id, name, "pw"))));
			((BaseUser)UserDirectory.GetUserById(id)).Session = sent;
			return id;
		}

		List<IMessage> To(Guid userId, MessageTypes type, int code)
		{
			return sent.Messages.Where(m => m.DestinationId == userId && m.Type == type && m.Code == code).ToList();
		}

		[Fact]
		public void ConnectAnswers200BroadcastsMetadataAndRaisesUserConnected()
		{
			UserEventArgs connecting = null, connected = null;
			// The handler changes the arguments before acceptance. The test then expects the
			// metadata and IsAdmin to come back in the connect event that anna receives.
			server.UserConnecting += (s, e) => { connecting = e; e.UserMetadata = "<profile level=\"3\"/>"; e.IsAdmin = true; };
			server.UserConnected += (s, e) => connected = e;
			Guid anna = Guid.NewGuid();

			IMessage answer = Answer(factory.CreateCommandMessageConnect(anna, "anna", "secret"));

			Assert.Equal(MessageTypes.Document, answer.Type);
			Assert.Equal(anna, answer.DestinationId);
			Assert.Equal("secret", connecting.Password);
			Assert.True(server.IsUserConnected(anna));
			// Single: anna gets exactly one event with code 50 addressed to her.
			BaseUser user = CommProtocolMessageInterpreter.ParseEventMessageUserConnected(To(anna, MessageTypes.Event, 50).Single());
			Assert.Equal("<profile level=\"3\"/>", user.Metadata);
			Assert.True(user.IsAdmin);
			Assert.Equal("anna", connected.User.Username);
		}

		[Fact]
		public void ConnectRefusals()
		{
			Guid anna = Connect("anna");
			Func<Guid, string, IMessage> connect = (id, name) => Answer(factory.CreateCommandMessageConnect(id, name, "pw"));
			// A second connect is refused with 401 whether the id or the name is already taken.
			Assert.Equal(401, CommProtocolMessageInterpreter.ParseResponseStatus(connect(anna, "other")));
			Assert.Equal(401, CommProtocolMessageInterpreter.ParseResponseStatus(connect(Guid.NewGuid(), "anna")));

			bool raised = false;
			server.UserConnected += (s, e) => raised = true;
			// Cancelling without setting Reason leaves it at None; the test expects 400 for that
			// case and 406 when Reason is OutTimeRange.
			server.UserConnecting += (s, e) => { e.Cancel = true; if(e.Username == "late") e.Reason = CommProtocolStatusCodes.OutTimeRange; };
			IMessage refused = connect(Guid.NewGuid(), "bruno");
			Assert.Equal(MessageTypes.Error, refused.Type);
			Assert.Equal(400, CommProtocolMessageInterpreter.ParseResponseStatus(refused));
			Assert.Equal(406, CommProtocolMessageInterpreter.ParseResponseStatus(connect(Guid.NewGuid(), "late")));
			Assert.False(raised);
			// Refused connects add no user, so only anna remains.
			Assert.Single(UserDirectory.GetUsers().Cast<IUser>());
		}

		[Fact]
		public void DisconnectLeavesChannelsAnswersAndBroadcasts()
		{
			Guid anna = Connect("anna"), bruno = Connect("bruno");
			Guid channelId = server.CreateChannel("room");
			IChannel channel = server.GetChannelById(channelId);
			channel.JoinChannel(UserDirectory.GetUserById(anna));
			channel.JoinChannel(UserDirectory.GetUserById(bruno));
			UserEventArgs disconnected = null;
			server.UserDisconnected += (s, e) => disconnected = e;

			IMessage answer = Answer(factory.CreateCommandMessageDisconnect(anna, "anna", true, false));

			Assert.Equal(200, CommProtocolMessageInterpreter.ParseResponseStatus(answer));
			Assert.False(channel.IsUserInChannel(anna));
			Assert.False(server.IsUserConnected(anna));
			Assert.Equal("anna", disconnected.Username);
			// Bruno receives one event with code 51 and one with code 60; anna gets no event with
			// code 51 after leaving.
			Assert.Single(To(bruno, MessageTypes.Event, 51));
			Assert.Single(To(bruno, MessageTypes.Event, 60));
			Assert.Empty(To(anna, MessageTypes.Event, 51));
		}

		[Fact]
		public void ChannelsCreateListAndGetById()
		{
			Guid anna = Connect("anna");
			ChannelEventArgs created = null;
			server.ChannelCreated += (s, e) => created = e;
			IMessage create = factory.CreateCommandMessageCreateChannel(anna, "Sala Cuori");
			// The sender is set explicitly on the command before it is sent.
			create.SenderId = anna;

			Guid channelId;
			CommProtocolMessageInterpreter.ParseResponseMessageCreateChannel(Answer(create), out channelId);

			Assert.Equal(channelId, created.ChannelId);
			Guid eventId; string eventName;
			CommProtocolMessageInterpreter.ParseEventMessageChannelCreated(To(anna, MessageTypes.Event, 55).Single(), out eventId, out eventName);
			Assert.Equal("Sala Cuori", eventName);
			Assert.Equal("Sala Cuori", CommProtocolMessageInterpreter.ParseResponseMessageGetChannels(Answer(factory.CreateCommandMessageGetChannels(anna)))[channelId]);
			Assert.Equal("Sala Cuori", CommProtocolMessageInterpreter.ParseResponseMessageGetChannels(Answer(factory.CreateCommandMessageGetChannelById(anna, channelId)))[channelId]);
			// An unknown channel id is answered with status 404.
			Assert.Equal(404, CommProtocolMessageInterpreter.ParseResponseStatus(Answer(factory.CreateCommandMessageGetChannelById(anna, Guid.NewGuid()))));
		}

		[Fact]
		public void DestroyChannelEmptiesItAndBroadcasts()
		{
			Guid anna = Connect("anna");
			Guid channelId = server.CreateChannel("room");
			// The channel reference is kept so the test can check it was emptied after the
			// container dropped it.
			IChannel channel = server.GetChannelById(channelId);
			Assert.Equal(200, CommProtocolMessageInterpreter.ParseResponseStatus(Answer(factory.CreateCommandMessageJoinChannel(anna, channelId))));
			ChannelEventArgs destroyed = null;
			server.ChannelDestroyed += (s, e) => destroyed = e;

			Assert.Equal(200, CommProtocolMessageInterpreter.ParseResponseStatus(Answer(factory.CreateCommandMessageDestroyChannel(anna, channelId))));

			Assert.Equal("room", destroyed.ChannelName);
			Assert.Null(server.GetChannelById(channelId));
			Assert.False(channel.IsUserInChannel(anna));
			Assert.Single(To(anna, MessageTypes.Event, 56));
		}

		[Fact]
		public void UsersListByIdAndOnline()
		{
			Guid anna = Connect("anna"), bruno = Connect("bruno");
			UserCollection users = CommProtocolMessageInterpreter.ParseResponseMessageGetUsers(Answer(factory.CreateCommandMessageGetUsers(anna)));
			// Sorted, because the Hashtable gives no stable order.
			Assert.Equal(new[] { "anna", "bruno" }, users.Cast<IUser>().Select(u => u.Username).OrderBy(n => n));
			Assert.Equal("bruno", CommProtocolMessageInterpreter.ParseResponseMessageGetUserById(Answer(factory.CreateCommandMessageGetUserById(anna, bruno))).Username);
			Assert.Equal(404, CommProtocolMessageInterpreter.ParseResponseStatus(Answer(factory.CreateCommandMessageGetUserById(anna, Guid.NewGuid()))));
			Assert.True(CommProtocolMessageInterpreter.ParseResponseMessageIsUserOnline(Answer(factory.CreateCommandMessageIsUserOnline(anna, bruno))));
			Assert.False(CommProtocolMessageInterpreter.ParseResponseMessageIsUserOnline(Answer(factory.CreateCommandMessageIsUserOnline(anna, Guid.NewGuid()))));
		}

		[Fact]
		public void UnknownCommandIsAnsweredWithAnError()
		{
			Guid anna = Connect("anna");
			// Code 99 has no handler, so the expected answer is a 501 Error addressed back to the
			// sender.
			IMessage answer = Answer(new Message(MessageTypes.Command, 99, anna, Guid.Empty, Guid.Empty, "<unknown/>"));
			Assert.Equal(MessageTypes.Error, answer.Type);
			Assert.Equal(anna, answer.DestinationId);
			Assert.Equal(501, CommProtocolMessageInterpreter.ParseResponseStatus(answer));
		}

		[Fact]
		public void SuspendedMatchHandlerAnswerReachesTheAsker()
		{
			Guid anna = Connect("anna");
			Guid match = Guid.NewGuid();
			string asked = null;
			server.LeavedMatch += (s, e) => { asked = e.Username; e.MatchGuid = match; e.Position = 2; };

			IMessage answer = Answer(factory.CreateCommandMessageLeavedMatch(anna, "anna"));

			Guid matchId; int position;
			CommProtocolMessageInterpreter.ParseResponseMessageLeavedMatch(answer, out matchId, out position);
			Assert.Equal(anna, answer.DestinationId);
			Assert.Equal("anna", asked);
			Assert.Equal(match, matchId);
			Assert.Equal(2, position);
		}

		[Fact]
		public void TournamentHandlerGetsStartAndItsAnswerReachesTheAsker()
		{
			Guid anna = Connect("anna");
			TorneoStatusEventArgs asked = null;
			server.GetTorneoStatus += (s, e) => { asked = e; e.Stato = 3; e.TurnoID = 5; e.Metadata = "<round n=\"5\"/>"; };

			IMessage answer = Answer(factory.CreateCommandMessageGetStatusTorneoAndStart(anna, "anna", true, 12));

			int status, torneo, turno; string metadata;
			CommProtocolMessageInterpreter.ParseResponseMessageGetStatusTorneoAndStart(answer, out status, out torneo, out turno, out metadata);
			Assert.Equal(anna, answer.DestinationId);
			Assert.True(asked.Start);
			Assert.Equal(12, asked.TorneoID);
			// The tournament id 12 comes from the command; status 3, turn 5 and the metadata come
			// from the handler.
			Assert.Equal(new object[] { 3, 12, 5, "<round n=\"5\"/>" }, new object[] { status, torneo, turno, metadata });
		}

		[Fact]
		public void DataMessagesReachOneUserEveryoneOrOnlyTheServer()
		{
			Guid anna = Connect("anna"), bruno = Connect("bruno");
			List<IMessage> seen = new List<IMessage>();
			server.DataMessageReceived += (s, e) => seen.Add(e.Message);
			// Clears the connect traffic so the counts below include only the three data messages.
			sent.Messages.Clear();

			server.ReceiveMessage(new Message(MessageTypes.Data, 1, anna, bruno, Guid.Empty, "to bruno"));
			server.ReceiveMessage(new Message(MessageTypes.Data, 1, anna, Message.Everyone, Guid.Empty, "to all"));
			// Guid.Empty as destination with no container reaches no user, only the
			// DataMessageReceived handlers.
			server.ReceiveMessage(new Message(MessageTypes.Data, 7, anna, Guid.Empty, Guid.Empty, "to the server"));

			Assert.Equal(new[] { "to bruno", "to all" }, To(bruno, MessageTypes.Data, 1).Select(m => m.Body));
			Assert.Equal(new[] { "to all" }, To(anna, MessageTypes.Data, 1).Select(m => m.Body));
			// Three deliveries: one to bruno, and a copy of the Everyone message to each of the
			// two users; every data message raises the event.
			Assert.Equal(3, sent.Messages.Count);
			Assert.Equal(3, seen.Count);
		}

		[Fact]
		public void ChannelMessageReachesOnlyThatChannelsUsers()
		{
			Guid anna = Connect("anna"), bruno = Connect("bruno"), carla = Connect("carla");
			Guid channelId = server.CreateChannel("room");
			Answer(factory.CreateCommandMessageJoinChannel(anna, channelId));
			Answer(factory.CreateCommandMessageJoinChannel(bruno, channelId));
			Answer(factory.CreateCommandMessageJoinChannel(carla, channelId));
			// Carla joins and then leaves, so the test shows that leaving stops delivery.
			Answer(factory.CreateCommandMessageLeaveChannel(carla, channelId));

			server.ReceiveMessage(new Message(MessageTypes.Data, 1, anna, Guid.Empty, channelId, "in the room"));

			// The sender is a member, so she also gets a copy.
			Assert.Single(To(anna, MessageTypes.Data, 1));
			// Each copy carries the channel id as its ContainerId.
			Assert.Equal(channelId, To(bruno, MessageTypes.Data, 1).Single().ContainerId);
			Assert.Empty(To(carla, MessageTypes.Data, 1));
		}

		static void WaitFor(Func<bool> condition)
		{
			// Polls up to 100 times, 50 ms apart, about 5 seconds in all, then asserts once more
			// so a timeout fails the test.
			for(int i = 0; i < 100 && !condition(); i++) Thread.Sleep(50);
			Assert.True(condition());
		}

		[Fact]
		public void TwoClientsOverLoopbackTcp()
		{
			// Port 0 lets the system pick a free port; clients read it back from transport.Port.
			ServerTransport transport = new ServerTransport(server, "127.0.0.1", 0);
			transport.Start();
			ClientChannelContainer anna = new ClientChannelContainer("127.0.0.1", transport.Port);
			ClientChannelContainer bruno = new ClientChannelContainer("127.0.0.1", transport.Port);
			try
			{
				// Metadata built from the name lets the test tell whose connect event anna saw.
				server.UserConnecting += (s, e) => e.UserMetadata = "profile of " + e.Username;
				List<string> annaSaw = new List<string>(), brunoSaw = new List<string>();
				anna.UserConnected += (s, e) => { lock(annaSaw) annaSaw.Add("connected " + e.UserMetadata); };
				bruno.ChannelCreated += (s, e) => { lock(brunoSaw) brunoSaw.Add("channel " + e.ChannelName); };
				bruno.DataMessageReceived += (s, e) => { lock(brunoSaw) brunoSaw.Add(e.Message.Body); };
				bool closed = false;
				anna.ConnectionClosed += (s, e) => closed = true;

				anna.Connect(Guid.NewGuid(), "anna", "pw");
				bruno.Connect(Guid.NewGuid(), "bruno", "pw");
				// A third client reusing the name anna gets 401, raised on the client as
				// CommProtocolException.
				Assert.Equal(401, Assert.Throws<CommProtocolException>(() => new ClientChannelContainer("127.0.0.1", transport.Port).Connect(Guid.NewGuid(), "anna")).StatusCode);
				WaitFor(() => annaSaw.Contains("connected profile of bruno"));
				Assert.True(anna.OnlineUsers.ContainsUser(bruno.UserId));
				Assert.Equal(2, bruno.GetUsers().Count);
				// The session name is set when the transport routes bruno's connect answer.
				Assert.NotEqual(Guid.Empty, transport.Sessions.GetSessionId("bruno"));

				Guid channelId = anna.CreateChannel("Sala Fiori");
				anna.JoinChannel(channelId);
				// Joining returns the channel's users, anna and bruno.
				Assert.Equal(2, bruno.JoinChannel(channelId).Count);
				anna.SendDataMessage(Guid.Empty, channelId, 1, "ciao sala");
				// A CRLF and XML special characters check that ToXml and FromXml give back the
				// body unchanged.
				anna.SendDataMessage(bruno.UserId, Guid.Empty, 1, "ciao bruno\r\n<b>&</b>");
				// Three items in order: the channel-created event, the channel message and the
				// direct message.
				WaitFor(() => brunoSaw.Count == 3);
				Assert.Equal(new[] { "channel Sala Fiori", "ciao sala", "ciao bruno\r\n<b>&</b>" }, brunoSaw);

				bruno.Disconnect(bruno.UserId);
				WaitFor(() => !anna.OnlineUsers.ContainsUser(bruno.UserId));
				// Closing each session makes OnClosed disconnect its user, which empties
				// UserDirectory and lets anna's client report ConnectionClosed.
				transport.Stop();
				WaitFor(() => closed && UserDirectory.GetUsers().Count == 0 && transport.Sessions.GetSessions().Count == 0);
			}
			finally
			{
				// Also runs when an assertion fails, so the listener and its sessions do not
				// outlive the test.
				transport.Stop();
			}
		}
	}
}
