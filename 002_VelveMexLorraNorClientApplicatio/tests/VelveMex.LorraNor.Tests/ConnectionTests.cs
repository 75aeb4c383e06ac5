/*
 * Integration tests that run real main windows against a ServerChannelContainer and a
 * ServerTransport started once on the configured address and port. The container accepts the
 * password 'pw', refuses the user 'late' with OutTimeRange, and gives every user the same
 * metadata. Data messages with no destination and no channel are queued; the test reads them with
 * GameServerGets and replies with GameServerSends. Helpers pump window messages while polling with
 * Until, and they read list rows and saved chat text to check what each window shows.
 */
using System;
using System.Collections.Concurrent;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Microsoft.Win32;
using VelveMex.CommunicationLayer;
using VelveMex.CommunicationLayer.Server;
using VelveMex.LorraNor.ClientApplication;
using VelveMex.LorraNor.ClientApplication.Controls;
using XPTable.Models;
using Xunit;
using Message = VelveMex.CommunicationLayer.Message;

namespace VelveMex.LorraNor.Tests
{
	/// <summary>
	/// The connected jobs between program windows, through the layer's own server container and transport on
	/// loopback; the test answers in the game server's place where a job needs it.
	/// </summary>
	public class ConnectionTests
	{
		const string BlackListKey = "Software\\LorraNor.it\\LorraNor\\General\\BlackList";
		static readonly ServerChannelContainer server = new ServerChannelContainer();
		/// <summary>
		/// Static so the container's handler can reach it; each test instance replaces it, and
		/// xUnit creates a new instance for every test, so no test sees messages left by another.
		/// </summary>
		static BlockingCollection<IMessage> toGameServer;

		static ConnectionTests()
		{
			server.UserConnecting += (s, e) =>
			{
				e.Cancel = e.Password != "pw" || e.Username == "late";
				if (e.Username == "late") e.Reason = CommProtocolStatusCodes.OutTimeRange;
				// The metadata is set even for refused users; its matches=3 is the value the
				// second test finds in column 4 of the online list.
				e.UserMetadata = "key=5;score=70;matches=3;fidelity=2;sex=F;province=TO";
			};
			server.DataMessageReceived += (s, e) =>
			{
				// Messages with both ids empty are the client's requests to the game server, such
				// as Tables, CreateTable and Sit.
				if (e.Message.DestinationId == Guid.Empty && e.Message.ContainerId == Guid.Empty) toGameServer.Add(e.Message);
			};
			new ServerTransport(server, ConfigurationManager.AppSettings["ServerAddress"], int.Parse(ConfigurationManager.AppSettings["ServerPort"])).Start();
		}

		public ConnectionTests()
		{
			toGameServer = new BlockingCollection<IMessage>();
		}

		static void WithWindows(int count, Action<LorraNorMainWnd[]> body)
		{
			Ui.Run(() =>
			{
				LorraNorMainWnd[] windows = Enumerable.Range(0, count).Select(i => new LorraNorMainWnd()).ToArray();
				try
				{
					// The windows are shown before the body runs, and DoEvents handles any
					// messages already queued.
					foreach (LorraNorMainWnd w in windows) w.Show();
					Application.DoEvents();
					body(windows);
				}
				finally
				{
					// Close disposes a window shown this way, so a window the body already closed
					// is skipped here.
					foreach (LorraNorMainWnd w in windows) if (!w.IsDisposed) w.Close();
				}
			});
		}

		static void ConnectBoth(LorraNorMainWnd[] w, string first, string second)
		{
			w[0].Connect(first, "pw");
			w[1].Connect(second, "pw");
			// Waiting for the second user to appear in the first window's list makes sure both
			// logins are complete before the test goes on.
			Until(() => UserRow(w[0], "usersOnlineList", second) != null);
		}

		static void Until(Func<bool> condition)
		{
			Stopwatch watch = Stopwatch.StartNew();
			// Polls every 20 ms, handling window messages in between, and fails with 'timed out'
			// after 10 seconds.
			while (!condition())
			{
				Assert.True(watch.ElapsedMilliseconds < 10000, "timed out");
				Application.DoEvents();
				Thread.Sleep(20);
			}
		}

		static string Conversation(LorraNorMainWnd w, string panel)
		{
			// The chat is read back through SaveConversation into a temporary file, which is
			// deleted once its HTML has been read.
			string file = Path.GetTempFileName();
			Ui.Field<ChatPanel>(w, panel).SaveConversation(file);
			string html = File.ReadAllText(file);
			File.Delete(file);
			return html;
		}

		static Row UserRow(LorraNorMainWnd w, string list, string name)
		{
			// Column 1 holds the user name; null means the user is not listed.
			return Ui.Field<TableModel>(Ui.Field<UsersListView>(w, list), "tblModelUsers").Rows.FirstOrDefault(r => r.Cells[1].Text == name);
		}

		static string Seat(LorraNorMainWnd w, Guid table, int seat)
		{
			Row row = Ui.Field<TableModel>(Ui.Field<TablesListView>(w, "tablesListView"), "tblModelTables").Rows.FirstOrDefault(r => (Guid)r.Tag == table);
			// Seat cells start at column 1: the tests find the n attribute at seat 0 and the e
			// attribute at seat 1. Null means the table is not listed.
			return row == null ? null : row.Cells[1 + seat].Text;
		}

		static void Select(Control list, string model, Func<Row, bool> which)
		{
			TableModel m = Ui.Field<TableModel>(list, model);
			// Selection.Select is non-public, so it is called by reflection on the first matching
			// row; First throws if no row matches.
			typeof(Selection).GetMethod("Select", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(m.Selections, new object[] { m.Rows.First(which) });
		}

		static void Say(LorraNorMainWnd w, string panel, string text)
		{
			ChatPanel chat = Ui.Field<ChatPanel>(w, panel);
			Ui.Field<RichTextBox>(chat, "rtxtMessage").Text = text;
			// Fills the message box and calls the private send handler the way a click on send
			// would.
			typeof(ChatPanel).GetMethod("OnSendMessage", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(chat, new object[] { chat, EventArgs.Empty });
		}

		static ToolStripItem Item(LorraNorMainWnd w, string name)
		{
			return Ui.Field<ToolStripItem>(w, name);
		}

		static XElement GameServerGets(int code)
		{
			IMessage m;
			// Waits at most 5 seconds for the next queued message, checks its code and returns its
			// body parsed as XML.
			Assert.True(toGameServer.TryTake(out m, 5000), "nothing reached the game server");
			Assert.Equal(code, m.Code);
			return XElement.Parse(m.Body);
		}

		static void GameServerSends(int code, Guid destinationId, Guid roomId, string body)
		{
			lock (server)
			{
				// Guid.Empty as the source stands for the game server. The tests send to a room
				// with an empty destination and a room id, and to one user with a user id and no
				// room.
				server.SendDataMessage(new Message(MessageTypes.Data, code, Guid.Empty, destinationId, roomId, body));
			}
		}

		static Guid Room(string name)
		{
			lock (server)
			{
				return server.CreateChannel(name);
			}
		}

		/// <summary>
		/// Each refused login leaves its reason in the status bar: no name, a wrong password, the
		/// 'late' user and a name already connected. A good login then enables Disconnect, and
		/// disconnecting removes the user from its own online list.
		/// </summary>
		[Fact]
		public void ConnectIsAcceptedOrTheRefusalIsTold()
		{
			WithWindows(2, w =>
			{
				ToolStripStatusLabel status = Ui.Field<ToolStripStatusLabel>(w[0], "mainStatusLabel");
				Ui.AcceptDialogs(() => Item(w[0], "mnuFileConnect").PerformClick());
				Assert.Contains("scrivi il nome utente", status.Text);
				Ui.AcceptDialogs(() => Assert.False(w[0].Connect("zed", "wrong")));
				Assert.Contains("password non validi", status.Text);
				Ui.AcceptDialogs(() => Assert.False(w[0].Connect("late", "pw")));
				Assert.Contains("data e l'ora", status.Text);
				Assert.True(w[1].Connect("ann", "pw"));
				Ui.AcceptDialogs(() => Assert.False(w[0].Connect("ann", "pw")));
				Assert.Contains("ann è già connesso", status.Text);
				Assert.False(Item(w[0], "mnuFileDisconnect").Enabled);

				Assert.True(w[0].Connect("zed", "pw"));
				Assert.Equal("Connesso come zed.", status.Text);
				Assert.True(Item(w[0], "mnuFileDisconnect").Enabled);
				Assert.False(Item(w[0], "mnuFileConnect").Enabled);
				Item(w[0], "mnuFileDisconnect").PerformClick();
				Assert.Equal("Disconnesso.", status.Text);
				Assert.True(Item(w[0], "mnuFileConnect").Enabled);
				Assert.Null(UserRow(w[0], "usersOnlineList", "zed"));
			});
		}

		/// <summary>
		/// Covers the metadata and online count shown for users, the arrival note, public and
		/// private chat, and the exit note when a window closes.
		/// </summary>
		[Fact]
		public void WindowsSeeEachOtherArriveChatAndLeave()
		{
			WithWindows(2, w =>
			{
				ConnectBoth(w, "amy", "ben");
				Assert.Equal(3, UserRow(w[0], "usersOnlineList", "ben").Cells[4].Data);
				Assert.Equal("Utenti online: 2", Ui.Field<ToolStripStatusLabel>(w[0], "usersOnlineStatusLabel").Text);
				Ui.AcceptDialogs(() => Item(w[0], "inviaUnMessaggioIstantaneoToolStripMenuItem1").PerformClick());
				Assert.Equal("Scegli prima un utente nella lista.", Ui.Field<ToolStripStatusLabel>(w[0], "mainStatusLabel").Text);
				Assert.Contains("ben è entrato.", Conversation(w[0], "chatPanelMain"));
				// amy was in first, so ben's window gets no arrival note for her.
				Assert.DoesNotContain("amy è entrato.", Conversation(w[1], "chatPanelMain"));

				Say(w[1], "chatPanelMain", "ciao a tutti :)");
				Until(() => Conversation(w[0], "chatPanelMain").Contains("ciao a tutti"));
				Assert.Contains("ben", Conversation(w[0], "chatPanelMain"));
				w[0].SendInstantMessage(AppProtocol.UserGuid("ben"), "ben", "solo per te");
				Until(() => Conversation(w[1], "chatPanelMain").Contains("solo per te"));
				Assert.Contains("amy (privato)", Conversation(w[1], "chatPanelMain"));

				w[1].Close();
				Until(() => UserRow(w[0], "usersOnlineList", "ben") == null);
				Assert.Contains("ben è uscito.", Conversation(w[0], "chatPanelMain"));
				Assert.Equal("Utenti online: 1", Ui.Field<ToolStripStatusLabel>(w[0], "usersOnlineStatusLabel").Text);
			});
		}

		[Fact]
		public void EnteringARoomFillsItsUsersTablesAndChat()
		{
			// The room exists on the container before either window enters it; the table id is
			// used only in the answer the test writes.
			Guid room = Room("Sala Blu"), table = Guid.NewGuid();
			WithWindows(2, w =>
			{
				w[0].Connect("cat", "pw");
				w[1].Connect("dan", "pw");
				w[1].EnterRoom(room);
				Assert.Equal(room.ToString(), (string)GameServerGets(AppProtocol.Tables).Attribute("room"));
				w[0].EnterRoom(room);
				GameServerGets(AppProtocol.Tables);
				// Only cat's window gets the table list, sent to its user id; dan, named in the n
				// attribute, then shows at seat 0.
				GameServerSends(AppProtocol.Tables, AppProtocol.UserGuid("cat"), Guid.Empty, "<tables room=\"" + room +
					"\"><table id=\"" + table + "\" room=\"" + room + "\" name=\"Tavolo 1\" n=\"dan\" e=\"\" s=\"\" w=\"\" observers=\"\"/></tables>");
				Until(() => Seat(w[0], table, 0) == "dan");
				Assert.NotNull(UserRow(w[0], "usersInChannelList", "dan"));
				Until(() => UserRow(w[1], "usersInChannelList", "cat") != null);
				Assert.Equal("Chat - Sala Blu", Ui.Field<TabPage>(w[0], "tabRoomChat").Text);

				Say(w[1], "chatPanelChannel", "chi gioca?");
				Until(() => Conversation(w[0], "chatPanelChannel").Contains("chi gioca?"));
				Assert.DoesNotContain("chi gioca?", Conversation(w[0], "chatPanelMain"));
			});
		}

		[Fact]
		public void StatusChangeReachesTheOtherList()
		{
			WithWindows(2, w =>
			{
				ConnectBoth(w, "eve", "fay");
				// A new user shows as Libero; choosing Occupato in the other window changes the
				// tooltip here, and choosing online sets it back.
				Assert.Equal("Libero", UserRow(w[0], "usersOnlineList", "fay").Cells[0].ToolTipText);
				Item(w[1], "occupatoToolStripMenuItem").PerformClick();
				Until(() => UserRow(w[0], "usersOnlineList", "fay").Cells[0].ToolTipText == "Occupato");
				Item(w[1], "inLineaToolStripMenuItem").PerformClick();
				Until(() => UserRow(w[0], "usersOnlineList", "fay").Cells[0].ToolTipText == "Libero");
			});
		}

		[Fact]
		public void BlackListedSenderIsNotShownAndTheListIsKept()
		{
			// The black list is kept in the registry, so its value is saved here and then put
			// back, or deleted, at the end.
			object saved = Registry.CurrentUser.GetValue(BlackListKey);
			try
			{
				WithWindows(2, w =>
				{
					ConnectBoth(w, "gil", "hal");
					Select(Ui.Field<UsersListView>(w[0], "usersOnlineList"), "tblModelUsers", r => r.Cells[1].Text == "hal");
					Item(w[0], "aggiungiAListaNeraToolStripMenuItem").PerformClick();
					Assert.Contains("hal", (string)Registry.CurrentUser.GetValue(BlackListKey));
					Assert.NotNull(UserRow(w[0], "blackListedUsersList", "hal"));

					w[1].SendTrill(AppProtocol.UserGuid("gil"), "gil");
					Say(w[1], "chatPanelMain", "compra qui");
					// Waiting on hal's own window shows the message went out. gil's later message
					// then marks the point by which hal's is expected to have arrived, and neither
					// hal's message nor the trill is shown.
					Until(() => Conversation(w[1], "chatPanelMain").Contains("compra qui"));
					Say(w[0], "chatPanelMain", "eccomi");
					Until(() => Conversation(w[0], "chatPanelMain").Contains("eccomi"));
					Assert.DoesNotContain("compra qui", Conversation(w[0], "chatPanelMain"));
					Assert.DoesNotContain("trillo", Conversation(w[0], "chatPanelMain"));
				});
				// A fresh window reads the black list back from the registry.
				WithWindows(1, w => Assert.NotNull(UserRow(w[0], "blackListedUsersList", "hal")));
			}
			finally
			{
				if (saved == null) Registry.CurrentUser.DeleteValue(BlackListKey, false); else Registry.CurrentUser.SetValue(BlackListKey, saved);
			}
		}

		[Fact]
		public void TableCreatedAndSeatTakenShowInTheOtherWindow()
		{
			Guid room = Room("Sala Oro"), other = Room("Sala Argento"), table = Guid.NewGuid(), suspended = Guid.NewGuid();
			// For ian the container reports a suspended match in position 2, which later comes
			// back as seat 's'.
			server.LeavedMatch += (s, e) => { if (e.Username == "ian") { e.MatchGuid = suspended; e.Position = 2; } };
			Func<string, string, string> tableXml = (n, e) => "<table id=\"" + table + "\" room=\"" + room +
				"\" name=\"Tavolo 1\" n=\"" + n + "\" e=\"" + e + "\" s=\"\" w=\"\" observers=\"\"/>";
			WithWindows(2, w =>
			{
				w[0].Connect("ian", "pw");
				w[1].Connect("joe", "pw");
				foreach (LorraNorMainWnd x in w)
				{
					x.EnterRoom(room);
					GameServerGets(AppProtocol.Tables);
				}
				Item(w[0], "creaUnaPartitaDueGiocatoriToolStripMenuItem").PerformClick();
				Assert.Equal(room.ToString(), (string)GameServerGets(AppProtocol.CreateTable).Attribute("room"));
				GameServerSends(AppProtocol.Table, Guid.Empty, room, tableXml("ian", ""));
				TablesListView joeTables = Ui.Field<TablesListView>(w[1], "tablesListView");
				Until(() => Seat(w[1], table, 0) == "ian");
				// The creator now sits at a table, so his create command turns off while the other
				// user's stays on.
				Until(() => !Item(w[0], "creaUnaPartitaDueGiocatoriToolStripMenuItem").Enabled);
				Assert.True(Item(w[1], "creaUnaPartitaDueGiocatoriToolStripMenuItem").Enabled);

				Select(joeTables, "tblModelTables", r => (Guid)r.Tag == table);
				Item(w[1], "giocaComeEstToolStripMenuItem1").PerformClick();
				XElement sit = GameServerGets(AppProtocol.Sit);
				// Sitting as East sends the table id together with seat 'e'.
				Assert.Equal(new[] { table.ToString(), "e" }, new[] { (string)sit.Attribute("table"), (string)sit.Attribute("seat") });
				GameServerSends(AppProtocol.Table, Guid.Empty, room, tableXml("ian", "joe"));
				Until(() => Seat(w[0], table, 1) == "joe");
				// Once joe holds a seat, his North command is disabled.
				Until(() => !Item(w[1], "giocaComeNordToolStripMenuItem1").Enabled);

				w[0].EnterRoom(other);
				GameServerGets(AppProtocol.Tables);
				// In another room ian's suspended-matches command is on, and it asks to sit at the
				// suspended match.
				Assert.True(Item(w[0], "partiteSospeseToolStripMenuItem").Enabled);
				Item(w[0], "partiteSospeseToolStripMenuItem").PerformClick();
				sit = GameServerGets(AppProtocol.Sit);
				Assert.Equal(new[] { suspended.ToString(), "s" }, new[] { (string)sit.Attribute("table"), (string)sit.Attribute("seat") });
			});
		}
	}
}
