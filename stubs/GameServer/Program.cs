// STAND-IN for the club's game server (not a rebuild of it): hosts the project's own ServerChannelContainer with its
// ServerTransport on the address of GameServer.exe.config, lets in the users of users.txt (standing in for the
// sign-in service) with their profile as metadata, creates the rooms and keeps their tables, seats and suspended
// matches for the LorraNor program (AppProtocol messages).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using VelveMex.CommunicationLayer;
using VelveMex.CommunicationLayer.Server;
using VelveMex.LorraNor.ClientApplication;

namespace VelveMex.LorraNor.GameServer
{
	class Table
	{
		public Guid Id = Guid.NewGuid();
		public Guid Room;
		public string Name;
		public string[] Seats = new string[4];
		public List<string> Observers = new List<string>();

		public bool Has(string user)
		{
			return Array.IndexOf(Seats, user) >= 0 || Observers.Contains(user);
		}

		public XElement ToXml()
		{
			XElement x = new XElement("table", new XAttribute("id", Id), new XAttribute("room", Room), new XAttribute("name", Name));
			for (int i = 0; i < 4; i++)
			{
				x.SetAttributeValue(AppProtocol.Seats[i], Seats[i] ?? "");
			}
			x.SetAttributeValue("observers", string.Join(",", Observers));
			return x;
		}
	}

	/// <summary>
	/// Every handler runs on a connection thread holding lock(server) (the transport's rule), so the state below
	/// needs no other lock.
	/// </summary>
	static class Program
	{
		static ServerChannelContainer server;
		static Dictionary<string, string[]> accounts = new Dictionary<string, string[]>();
		static Dictionary<Guid, string> profiles = new Dictionary<Guid, string>();
		static Dictionary<Guid, string> statuses = new Dictionary<Guid, string>();
		static List<Table> tables = new List<Table>();
		static Dictionary<string, KeyValuePair<Guid, int>> suspended = new Dictionary<string, KeyValuePair<Guid, int>>();

		static void Main()
		{
			string usersFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings["UsersFile"]);
			foreach (string line in File.ReadAllLines(usersFile))
			{
				string[] f = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
				if (f.Length >= 2 && !f[0].StartsWith("#"))
				{
					accounts[f[0]] = new[] { f[1], f.Length > 2 ? f[2] : "" };
				}
			}
			server = new ServerChannelContainer();
			server.UserConnecting += OnUserConnecting;
			server.UserConnected += OnUserConnected;
			server.UserDisconnected += OnUserDisconnected;
			server.LeavedMatch += OnLeavedMatch;
			server.DataMessageReceived += OnDataMessage;
			foreach (string room in ConfigurationManager.AppSettings["Rooms"].Split(';'))
			{
				server.CreateChannel(room.Trim());
			}
			ServerTransport transport = new ServerTransport(server, ConfigurationManager.AppSettings["Address"],
				int.Parse(ConfigurationManager.AppSettings["Port"]));
			transport.Start();
			Console.WriteLine("Game server stand-in on {0}:{1}, {2} users, rooms: {3}", ConfigurationManager.AppSettings["Address"],
				transport.Port, accounts.Count, ConfigurationManager.AppSettings["Rooms"]);
			Thread.Sleep(Timeout.Infinite);
		}

		static void OnUserConnecting(object sender, UserEventArgs e)
		{
			string[] account;
			e.Cancel = !accounts.TryGetValue(e.Username, out account) || account[0] != e.Password;
			if (!e.Cancel)
			{
				e.UserMetadata = account[1];
				profiles[e.UserId] = account[1];
			}
			Console.WriteLine("{0} {1}", e.Username, e.Cancel ? "refused" : "connecting");
		}

		/// <summary>
		/// Tells the new user the statuses and profiles of the users already online.
		/// </summary>
		static void OnUserConnected(object sender, UserEventArgs e)
		{
			XElement users = new XElement("users");
			foreach (KeyValuePair<Guid, string> s in statuses)
			{
				users.Add(new XElement("user", new XAttribute("id", s.Key), new XAttribute("status", s.Value),
					new XAttribute("profile", profiles[s.Key])));
			}
			statuses[e.UserId] = "Online";
			Send(AppProtocol.Users, e.UserId, Guid.Empty, users);
		}

		static void OnUserDisconnected(object sender, UserEventArgs e)
		{
			LeaveTables(e.Username, Guid.Empty, t => true);
			statuses.Remove(e.UserId);
			profiles.Remove(e.UserId);
			Console.WriteLine("{0} disconnected", e.Username);
		}

		static void OnLeavedMatch(object sender, LeavedMatchEventArgs e)
		{
			KeyValuePair<Guid, int> match;
			if (suspended.TryGetValue(e.Username, out match))
			{
				e.MatchGuid = match.Key;
				e.Position = match.Value;
			}
		}

		static void OnDataMessage(object sender, MessageEventArgs e)
		{
			IMessage m = e.Message;
			IUser user = UserDirectory.GetUserById(m.SenderId);
			if (user == null || m.ContainerId != Guid.Empty)
			{
				return;
			}
			if (m.DestinationId == Message.Everyone && m.Code == AppProtocol.Status)
			{
				statuses[m.SenderId] = (string)XElement.Parse(m.Body).Attribute("value");
			}
			if (m.DestinationId != Guid.Empty)
			{
				return;
			}
			XElement body = XElement.Parse(m.Body);
			string name = user.Username;
			Table table = FindTable((Guid?)body.Attribute("table") ?? Guid.Empty);
			switch (m.Code)
			{
				case AppProtocol.Tables:
					Guid room = (Guid)body.Attribute("room");
					LeaveTables(name, user.UserId, t => t.Room != room);
					Send(AppProtocol.Tables, user.UserId, Guid.Empty, new XElement("tables", new XAttribute("room", room),
						tables.Where(t => t.Room == room).Select(t => t.ToXml())));
					break;
				case AppProtocol.CreateTable:
					table = new Table { Room = (Guid)body.Attribute("room") };
					table.Name = "Tavolo " + (tables.Count(t => t.Room == table.Room) + 1);
					tables.Add(table);
					TakeSeat(user, table, 0);
					break;
				case AppProtocol.Sit:
					TakeSeat(user, table, Array.IndexOf(AppProtocol.Seats, (string)body.Attribute("seat")));
					break;
				case AppProtocol.Observe:
					TakeSeat(user, table, -1);
					break;
				case AppProtocol.JoinUserTable:
					IUser other = UserDirectory.GetUserById((Guid)body.Attribute("user"));
					table = other == null ? null : tables.FirstOrDefault(t => t.Has(other.Username));
					if (table == null)
					{
						Refuse(user, "L'utente non è a un tavolo.");
						break;
					}
					TakeSeat(user, table, Array.IndexOf(table.Seats, null));
					break;
			}
		}

		static Table FindTable(Guid id)
		{
			return tables.FirstOrDefault(t => t.Id == id);
		}

		/// <summary>
		/// Seats the user (seat -1: as an observer) after freeing any place it had, and tells the room.
		/// </summary>
		static void TakeSeat(IUser user, Table table, int seat)
		{
			if (table == null)
			{
				Refuse(user, "Il tavolo non c'è più.");
				return;
			}
			if (seat >= 0 && table.Seats[seat] != null && table.Seats[seat] != user.Username)
			{
				Refuse(user, "Il posto " + AppProtocol.Seats[seat].ToUpper() + " di " + table.Name + " è occupato.");
				return;
			}
			LeaveTables(user.Username, Guid.Empty, t => true);
			if (seat >= 0)
			{
				table.Seats[seat] = user.Username;
				suspended.Remove(user.Username);
			}
			else
			{
				table.Observers.Add(user.Username);
			}
			Console.WriteLine("{0} at {1} ({2})", user.Username, table.Name, seat >= 0 ? AppProtocol.Seats[seat] : "observer");
			SendTable(table, user.UserId);
			SendStatus(user.UserId, seat >= 0 ? "IsPlaying" : "IsObserving");
		}

		/// <summary>
		/// Frees the user's places at the tables chosen; a seat left is kept as the user's suspended match.
		/// </summary>
		static void LeaveTables(string name, Guid userId, Func<Table, bool> leave)
		{
			foreach (Table t in tables.Where(t => leave(t) && t.Has(name)).ToList())
			{
				int seat = Array.IndexOf(t.Seats, name);
				if (seat >= 0)
				{
					t.Seats[seat] = null;
					suspended[name] = new KeyValuePair<Guid, int>(t.Id, seat);
				}
				t.Observers.Remove(name);
				SendTable(t, Guid.Empty);
				if (userId != Guid.Empty)
				{
					SendStatus(userId, "Online");
				}
			}
		}

		static void SendTable(Table table, Guid actorId)
		{
			Send(AppProtocol.Table, Guid.Empty, table.Room, table.ToXml());
			IChannel room = server.GetChannelById(table.Room);
			if (actorId != Guid.Empty && (room == null || !room.IsUserInChannel(actorId)))
			{
				Send(AppProtocol.Table, actorId, Guid.Empty, table.ToXml());
			}
		}

		static void SendStatus(Guid userId, string status)
		{
			statuses[userId] = status;
			Send(AppProtocol.Status, Message.Everyone, Guid.Empty,
				new XElement("status", new XAttribute("user", userId), new XAttribute("value", status)));
		}

		static void Refuse(IUser user, string text)
		{
			Send(AppProtocol.Refused, user.UserId, Guid.Empty, new XElement("refused", new XAttribute("text", text)));
		}

		static void Send(int code, Guid destinationId, Guid roomId, XElement body)
		{
			server.SendDataMessage(new Message(MessageTypes.Data, code, Guid.Empty, destinationId, roomId,
				body.ToString(SaveOptions.DisableFormatting)));
		}
	}
}
