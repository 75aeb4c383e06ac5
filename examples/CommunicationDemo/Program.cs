using System;
using System.Threading;
using VelveMex.CommunicationLayer;
using VelveMex.CommunicationLayer.Client;
using VelveMex.CommunicationLayer.Server;

namespace CommunicationDemo
{
	/// <summary>
	/// Starts a server container with the TCP transport, connects two clients, creates a channel,
	/// exchanges messages and prints what each side receives.
	/// Usage: CommunicationDemo.exe [address] [port]   (default 127.0.0.1, any free port)
	/// </summary>
	class Program
	{
		static void Main(string[] args)
		{
			string address = args.Length > 0 ? args[0] : "127.0.0.1";
			int port = args.Length > 1 ? int.Parse(args[1]) : 0;

			ServerChannelContainer server = new ServerChannelContainer();
			server.UserConnecting += (s, e) => e.UserMetadata = "<profile name=\"" + e.Username + "\" />";
			server.UserConnected += (s, e) => Print("server", "user connected: " + e.Username);
			server.ChannelCreated += (s, e) => Print("server", "channel created: " + e.ChannelName);
			server.DataMessageReceived += (s, e) => Print("server", "data message from " + Name(e.Message.SenderId) + ": " + e.Message.Body);
			server.UserDisconnected += (s, e) => Print("server", "user disconnected: " + e.Username);
			ServerTransport transport = new ServerTransport(server, address, port);
			transport.Start();
			Print("server", "listening on " + address + ":" + transport.Port);

			ClientChannelContainer anna = Client("anna", address, transport.Port);
			ClientChannelContainer bruno = Client("bruno", address, transport.Port);
			Thread.Sleep(300);
			Print("anna", "online users: " + Names(anna.GetUsers()));

			Guid channelId = anna.CreateChannel("Sala Picche");
			anna.JoinChannel(channelId);
			Print("bruno", "users in the channel after joining: " + Names(bruno.JoinChannel(channelId)));
			anna.SendDataMessage(Guid.Empty, channelId, 1, "Ciao a tutti nella sala!");
			bruno.SendDataMessage(anna.UserId, Guid.Empty, 1, "Ciao Anna, solo per te");
			bruno.SendDataMessage(Message.Everyone, Guid.Empty, 1, "Ciao a tutti!");
			Thread.Sleep(500);

			bruno.Disconnect(bruno.UserId);
			Thread.Sleep(300);
			anna.Disconnect(anna.UserId);
			transport.Stop();
			Print("server", "stopped");
		}

		static ClientChannelContainer Client(string name, string address, int port)
		{
			ClientChannelContainer client = new ClientChannelContainer(address, port);
			client.UserConnected += (s, e) => Print(name, "user connected: " + e.Username + " metadata " + e.UserMetadata);
			client.UserDisconnected += (s, e) => Print(name, "user disconnected: " + e.Username);
			client.ChannelCreated += (s, e) => Print(name, "channel created: " + e.ChannelName);
			client.UserJoinedChannel += (s, e) => Print(name, e.Username + " joined the channel");
			client.UserLeftChannel += (s, e) => Print(name, e.Username + " left the channel");
			client.DataMessageReceived += (s, e) => Print(name, "message from " + Name(e.Message.SenderId)
				+ (e.Message.ContainerId != Guid.Empty ? " in the channel" : "") + ": " + e.Message.Body);
			client.Connect(Guid.NewGuid(), name, "secret");
			Print(name, "connected");
			return client;
		}

		static string Name(Guid userId)
		{
			IUser user = UserDirectory.GetUserById(userId);
			return user == null ? userId.ToString() : user.Username;
		}

		static string Names(UserCollection users)
		{
			System.Collections.Generic.List<string> names = new System.Collections.Generic.List<string>();
			foreach(IUser user in users) names.Add(user.Username);
			names.Sort();
			return string.Join(", ", names.ToArray());
		}

		static void Print(string side, string text)
		{
			lock(typeof(Program)) Console.WriteLine("[{0}] {1}", side, text);
		}
	}
}
