/*
 * Connects the window to the game server and keeps its views in step with it: users, rooms, chat,
 * statuses, contacts and tables. Every event of the communication layer's client is posted to the
 * UI thread through OnUi, which drops it once the window holds another connection or none; data
 * messages then reach OnDataMessage, which sorts them by AppProtocol code. The dictionaries keyed
 * by user id are the window's picture of the server and are emptied by ClearConnection, while
 * favourites and the black list are names kept in the registry and mapped to ids with
 * AppProtocol.UserGuid.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Security;
using System.Windows.Forms;
using System.Xml.Linq;
using Microsoft.Win32;
using VelveMex.CommunicationLayer;
using VelveMex.CommunicationLayer.Client;
using Message = VelveMex.CommunicationLayer.Message;
using VelveMex.LorraNor.ClientApplication.Controls;

namespace VelveMex.LorraNor.ClientApplication
{
	/// <summary>
	/// The jobs that need the game server (connection, users, chat, rooms, status, contacts, tables), through the
	/// communication layer's client and the AppProtocol data messages.
	/// </summary>
	partial class LorraNorMainWnd
	{
		/// <summary>
		/// Registry value names under the current user's root; each holds one contact list as names
		/// joined by ';', read by LoadContacts and rewritten whole by SetContact.
		/// </summary>
		private const string FavouritesKeyName = "Software\\LorraNor.it\\LorraNor\\General\\Favourites";
		private const string BlackListKeyName = "Software\\LorraNor.it\\LorraNor\\General\\BlackList";

		/// <summary>
		/// The live connection, or null when disconnected; OnUi compares posted updates against it,
		/// so replacing or clearing it cuts off the old connection's events.
		/// </summary>
		private ClientChannelContainer client;
		private string userName;
		/// <summary>
		/// Guid.Empty while in no room; room chat and table lists of any other room are ignored by
		/// comparing against it.
		/// </summary>
		private Guid currentRoom;
		/// <summary>
		/// An id is here from UserArrived to UserLeft, and its presence is the online test used for
		/// instant messages, trills and contact rows.
		/// </summary>
		private Dictionary<Guid, string> userNames = new Dictionary<Guid, string>();
		/// <summary>
		/// Profiles and statuses outlive UserLeft; a returning user gets a fresh Online status from
		/// UserArrived but keeps the old profile unless a new one arrives.
		/// </summary>
		private Dictionary<Guid, string> profiles = new Dictionary<Guid, string>();
		private Dictionary<Guid, UserStatus> statuses = new Dictionary<Guid, UserStatus>();
		private Dictionary<Guid, string> roomNames = new Dictionary<Guid, string>();
		/// <summary>
		/// Tables of the current room where this user sits or observes; whether it is empty decides
		/// AutoEnable's UserInTable.
		/// </summary>
		private HashSet<Guid> tablesWithMe = new HashSet<Guid>();
		private List<string> favourites, blackList;

		/// <summary>
		/// Wires the controls' events (called by the constructor) and shows the saved contacts.
		/// </summary>
		private void InitializeConnection()
		{
			// The four user lists share one set of handlers, so each list's context menu acts the
			// same whatever tab it sits in.
			foreach (UsersListView list in new[] { this.usersOnlineList, this.usersInChannelList, this.favouriteUsersList, this.blackListedUsersList })
			{
				list.SendPrivateMessageClick += (s, e) => this.SendInstantMessage(e.UserId, e.UserName);
				list.SendTrillClick += (s, e) => this.SendTrill(e.UserId, e.UserName);
				list.AddToFavouritesClick += (s, e) => this.SetContact(this.favourites, FavouritesKeyName, this.favouriteUsersList, e.UserName, true);
				list.RemoveFromFavouritesClick += (s, e) => this.SetContact(this.favourites, FavouritesKeyName, this.favouriteUsersList, e.UserName, false);
				list.AddToBlackListClick += (s, e) => this.SetContact(this.blackList, BlackListKeyName, this.blackListedUsersList, e.UserName, true);
				list.RemoveFromBlackListClick += (s, e) => this.SetContact(this.blackList, BlackListKeyName, this.blackListedUsersList, e.UserName, false);
				list.ShowProfileClick += (s, e) => this.ShowProfile(e.UserName);
				list.JoinUserTableClick += (s, e) => this.SendToServer(AppProtocol.JoinUserTable, new XElement("join", new XAttribute("user", e.UserId)));
			}
			this.channelsList.EnterChannelClick += (s, e) => this.EnterRoom(e.ChannelId);
			this.chatPanelMain.MessageSent += (s, e) => this.SendData(Message.Everyone, Guid.Empty, AppProtocol.Chat, e.Message);
			// Room chat typed while in no room is not sent anywhere; the user only gets a local
			// notice.
			this.chatPanelChannel.MessageSent += (s, e) =>
			{
				if (this.currentRoom == Guid.Empty)
					this.chatPanelChannel.AppendSystemMessage("Entra in una stanza per parlare con chi c'è.");
				else
					this.SendData(Guid.Empty, this.currentRoom, AppProtocol.Chat, e.Message);
			};
			this.chatPanelMain.SavingConversation += this.OnSavingConversation;
			this.chatPanelChannel.SavingConversation += this.OnSavingConversation;
			// Closing the window always goes through Disconnect, which does nothing when not
			// connected.
			this.FormClosing += (s, e) => this.Disconnect();
			// Contacts are loaded before any connection, and with no online users ShowContact adds
			// them as offline rows.
			this.favourites = LoadContacts(FavouritesKeyName);
			this.blackList = LoadContacts(BlackListKeyName);
			this.favourites.ForEach(n => this.ShowContact(this.favouriteUsersList, n));
			this.blackList.ForEach(n => this.ShowContact(this.blackListedUsersList, n));
		}

		/// <summary>
		/// Tells the user something in the status bar and in a message box.
		/// </summary>
		private void Tell(string text)
		{
			this.mainStatusLabel.Text = text;
			MessageBox.Show(this, text, "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Information);
		}

		#region Connection

		private void OnMenuFileConnect(object sender, EventArgs e)
		{
			string[] values = InputDialog.Ask(this, "Accedi a LorraNor", 1, "Nome utente", "Password");
			// values is null on cancel; a blank or spaces-only name is refused, and only the name
			// is trimmed, so the password reaches Connect exactly as typed.
			if (values != null && values[0].Trim().Length > 0)
			{
				this.Connect(values[0].Trim(), values[1]);
			}
			else if (values != null)
			{
				this.Tell("Accesso negato: scrivi il nome utente.");
			}
		}

		private void OnMenuFileDisconnect(object sender, EventArgs e)
		{
			this.Disconnect();
		}

		/// <summary>
		/// Connects to the game server of the config file; on success the window shows the users and the rooms.
		/// </summary>
		internal bool Connect(string user, string password)
		{
			string address = ConfigurationManager.AppSettings["ServerAddress"], port = ConfigurationManager.AppSettings["ServerPort"];
			ClientChannelContainer c = new ClientChannelContainer(address, int.Parse(port));
			// Handlers are attached before connecting and each captures c, so OnUi can tell this
			// connection's events from those of any later one; events of a failed attempt are
			// dropped because this.client never becomes c.
			c.UserConnected += (s, e) => this.OnUi(c, () => this.UserArrived(e.UserId, e.Username, e.UserMetadata, true));
			c.UserDisconnected += (s, e) => this.OnUi(c, () => this.UserLeft(e.UserId, e.Username));
			c.ChannelCreated += (s, e) => this.OnUi(c, () => this.AddRoom(e.ChannelId, e.ChannelName));
			c.ChannelDestroyed += (s, e) => this.OnUi(c, () => this.channelsList.RemoveChannel(e.ChannelId));
			c.UserJoinedChannel += (s, e) => this.OnUi(c, () => { if (e.ChannelId == this.currentRoom) this.ShowUser(this.usersInChannelList, e.UserId, e.Username); });
			c.UserLeftChannel += (s, e) => this.OnUi(c, () => { if (e.ChannelId == this.currentRoom) this.usersInChannelList.RemovePlayer(e.UserId); });
			c.DataMessageReceived += (s, e) => this.OnUi(c, () => this.OnDataMessage(e.Message));
			c.ConnectionClosed += (s, e) => this.OnUi(c, () => { this.ClearConnection(); this.Tell("La connessione al server di gioco si è chiusa."); });
			try
			{
				// The id is derived from the lower-cased user name, so it matches the id every
				// other client computes for the same name.
				c.Connect(AppProtocol.UserGuid(user), user, password);
			}
			catch (CommProtocolException ex)
			{
				// A refusal by the server carries a status code that RefusalText turns into a
				// message; network failures get a different message below, and any other exception
				// is not caught here.
				this.Tell(RefusalText(ex.StatusCode, user));
				return false;
			}
			catch (Exception ex) when (ex is SocketException || ex is IOException || ex is TimeoutException)
			{
				this.Tell("Il server di gioco (" + address + ":" + port + ") non risponde.");
				return false;
			}
			// The connection is stored before the users and rooms are loaded, so updates its
			// events posted meanwhile pass OnUi's check when they run.
			this.client = c;
			this.userName = user;
			UserCollection online = c.GetUsers();
			List<IUser> users;
			// The lock is held only while the users are copied; the window's lists are filled from
			// the copy afterwards.
			lock (online.SyncRoot)
			{
				users = online.Cast<IUser>().ToList();
			}
			foreach (IUser u in users)
			{
				// announce is false, so users already online at connect time produce no "entered"
				// lines in the chat.
				this.UserArrived(u.UserId, u.Username, ((BaseUser)u).Metadata, false);
			}
			foreach (IChannel room in c.GetChannels())
			{
				this.AddRoom(room.ChannelId, room.ChannelName);
			}
			// Setting Connected makes AutoEnable refresh the enabled state of every managed menu
			// item and control.
			this.autoEnableManager.Connected = true;
			this.mainStatusLabel.Text = "Connesso come " + user + ".";
			this.chatPanelMain.AppendSystemMessage("Sei connesso come " + user + ".");
			return true;
		}

		/// <summary>
		/// Any code not listed, for example 42, gives the generic text ending in "(codice 42)."
		/// </summary>
		private static string RefusalText(int statusCode, string user)
		{
			switch (statusCode)
			{
				case (int)CommProtocolStatusCodes.InvalidCredentials: return "Accesso negato: nome utente o password non validi.";
				case (int)CommProtocolStatusCodes.AlreadyConnected: return "Accesso negato: l'utente " + user + " è già connesso.";
				case (int)CommProtocolStatusCodes.OutTimeRange: return "Accesso negato: la data e l'ora di questo computer non corrispondono a quelle del server. Correggile e riprova.";
				default: return "Accesso negato dal server di gioco (codice " + statusCode + ").";
			}
		}

		internal void Disconnect()
		{
			ClientChannelContainer c = this.client;
			if (c != null)
			{
				// The window forgets the connection before telling the server, so any event of c
				// posted afterwards is dropped by OnUi; I/O and timeout errors while saying
				// goodbye are swallowed, other exceptions propagate.
				this.ClearConnection();
				try
				{
					c.Disconnect(c.UserId);
				}
				catch (Exception ex) when (ex is IOException || ex is TimeoutException)
				{
					// The server drops the user when the connection closes.
				}
			}
		}

		private void ClearConnection()
		{
			this.client = null;
			this.currentRoom = Guid.Empty;
			this.userNames.Clear();
			this.profiles.Clear();
			this.statuses.Clear();
			this.roomNames.Clear();
			this.tablesWithMe.Clear();
			this.usersOnlineList.Clear();
			this.usersInChannelList.Clear();
			this.channelsList.Clear();
			this.tablesListView.Clear();
			// Contacts are not removed but set to Offline in both contact lists, so they stay
			// visible while disconnected.
			foreach (string name in this.favourites.Concat(this.blackList))
			{
				this.favouriteUsersList.UpdatePlayerStatus(AppProtocol.UserGuid(name), UserStatus.Offline);
				this.blackListedUsersList.UpdatePlayerStatus(AppProtocol.UserGuid(name), UserStatus.Offline);
			}
			this.tabRoomTables.Text = "Partite";
			this.tabRoomChat.Text = "Chat";
			this.SetDisconnectedState();
		}

		/// <summary>
		/// Runs an update of the connection c on the UI thread, unless the window left that connection meanwhile.
		/// </summary>
		private void OnUi(ClientChannelContainer c, Action action)
		{
			// BeginInvoke needs a window handle, so updates arriving before the handle exists or
			// after disposal are discarded; it posts without waiting, and the client check runs
			// later on the UI thread against the connection current at that moment.
			if (this.IsHandleCreated && !this.IsDisposed)
			{
				this.BeginInvoke((MethodInvoker)delegate { if (this.client == c) action(); });
			}
		}

		private bool SendData(Guid destinationId, Guid roomId, int code, string body)
		{
			// Returns false, after a notice in the main chat, when not connected; callers echo
			// what they sent only on true.
			if (this.client == null)
			{
				this.chatPanelMain.AppendSystemMessage("Non sei connesso al server di gioco.");
				return false;
			}
			this.client.SendDataMessage(destinationId, roomId, code, body);
			return true;
		}

		private void SendToServer(int code, XElement body)
		{
			// Both destination and room are Guid.Empty, and the XML is written on one line without
			// indentation.
			this.SendData(Guid.Empty, Guid.Empty, code, body.ToString(SaveOptions.DisableFormatting));
		}

		#endregion

		#region Users, chat, status

		private void UserArrived(Guid id, string name, string profile, bool announce)
		{
			// known marks a repeat arrival, such as a user both in the initial list and reported
			// by a UserConnected event; a repeat keeps the stored status and is not announced.
			bool known = this.userNames.ContainsKey(id);
			this.userNames[id] = name;
			// An empty profile keeps the one stored before.
			if (!string.IsNullOrEmpty(profile)) this.profiles[id] = profile;
			if (!known) this.statuses[id] = UserStatus.Online;
			this.ShowInLists(id);
			this.usersOnlineStatusLabel.Text = "Utenti online: " + this.userNames.Count;
			// The user's own arrival is never announced to themselves.
			if (announce && !known && name != this.userName)
			{
				this.chatPanelMain.AppendSystemMessage(name + " è entrato.");
			}
		}

		private void UserLeft(Guid id, string name)
		{
			this.userNames.Remove(id);
			this.usersOnlineList.RemovePlayer(id);
			this.usersInChannelList.RemovePlayer(id);
			this.favouriteUsersList.UpdatePlayerStatus(id, UserStatus.Offline);
			this.blackListedUsersList.UpdatePlayerStatus(id, UserStatus.Offline);
			this.usersOnlineStatusLabel.Text = "Utenti online: " + this.userNames.Count;
			this.chatPanelMain.AppendSystemMessage(name + " è uscito.");
		}

		private void ShowInLists(Guid id)
		{
			string name;
			// Users not online are skipped; ShowContact then adds a contact row only when the name
			// is in that contact list.
			if (!this.userNames.TryGetValue(id, out name)) return;
			this.ShowUser(this.usersOnlineList, id);
			this.ShowContact(this.favouriteUsersList, name);
			this.ShowContact(this.blackListedUsersList, name);
		}

		/// <summary>
		/// Adds or refreshes an online user's row with the profile (key;score;matches;fidelity;sex;province) and status.
		/// </summary>
		private void ShowUser(UsersListView list, Guid id, string knownName = null)
		{
			string name, profile;
			// The name comes from the online users, else from knownName, which room joins pass;
			// with neither, no row is drawn.
			if (!this.userNames.TryGetValue(id, out name) && (name = knownName) == null) return;
			Dictionary<string, string> p = new Dictionary<string, string>();
			this.profiles.TryGetValue(id, out profile);
			// Pairs are split on ';' and each at its first '=', so "key=3;score=120;sex=F" gives
			// key 3, score 120, matches 0, fidelity 0, sex Female and an empty province; items
			// without '=' are ignored and a repeated key keeps its last value.
			foreach (string pair in (profile ?? "").Split(';').Where(x => x.Contains('=')))
			{
				p[pair.Substring(0, pair.IndexOf('=')).Trim()] = pair.Substring(pair.IndexOf('=') + 1).Trim();
			}
			Func<string, string, string> get = (k, d) => p.ContainsKey(k) ? p[k] : d;
			int key = int.Parse(get("key", "-1")), score = int.Parse(get("score", "0")), matches = int.Parse(get("matches", "0"));
			// InvariantCulture makes "0.75" parse the same on a machine whose culture writes
			// decimals with a comma.
			float fidelity = float.Parse(get("fidelity", "0"), CultureInfo.InvariantCulture);
			UserSex sex = get("sex", "") == "M" ? UserSex.Male : get("sex", "") == "F" ? UserSex.Female : UserSex.Undefined;
			// A user with no status stored yet is shown Online.
			UserStatus status = this.statuses.ContainsKey(id) ? this.statuses[id] : UserStatus.Online;
			list.AddPlayer(id, name, key, score, matches, fidelity, sex, get("province", ""), status);
			list.UpdatePlayerInfo(id, key, score, matches, fidelity, sex, get("province", ""));
		}

		private void OnDataMessage(IMessage m)
		{
			string sender;
			this.userNames.TryGetValue(m.SenderId, out sender);
			// Chat, instant messages and trills (codes up to Trill) are dropped when the sender is
			// not among the online users or its name is black-listed.
			if (m.Code <= AppProtocol.Trill && (sender == null || this.blackList.Contains(sender)))
			{
				return;
			}
			// Codes from Status up carry an XML body and are parsed here; the three lower codes
			// carry plain text.
			XElement x = m.Code < AppProtocol.Status ? null : XElement.Parse(m.Body);
			switch (m.Code)
			{
				case AppProtocol.Chat:
					// Chat with no room goes to the main panel and chat of the current room to the
					// room panel; chat of any other room is ignored.
					if (m.ContainerId == Guid.Empty) this.chatPanelMain.AppendUserMessage(sender, m.Body);
					else if (m.ContainerId == this.currentRoom) this.chatPanelChannel.AppendUserMessage(sender, m.Body);
					break;
				case AppProtocol.InstantMessage:
					this.chatPanelMain.AppendUserMessage(sender + " (privato)", m.Body);
					this.tabMainPanel.SelectedTab = this.tabMainRoomChat;
					break;
				case AppProtocol.Trill:
					this.chatPanelMain.AppendSystemMessage(sender + " ti ha mandato un trillo!");
					this.apriLorraNorToolStripMenuItem_Click(this, EventArgs.Empty);
					break;
				case AppProtocol.Status:
					// The value is an enum member name, e.g. value="Busy", the form
					// SetPersonalStatus writes.
					this.SetStatus((Guid)x.Attribute("user"), (UserStatus)Enum.Parse(typeof(UserStatus), (string)x.Attribute("value")));
					break;
				case AppProtocol.Users:
					foreach (XElement u in x.Elements("user"))
					{
						// Each listed user's profile is stored first, so ShowInLists draws the
						// rows with it, and then its status is applied to all lists.
						this.profiles[(Guid)u.Attribute("id")] = (string)u.Attribute("profile");
						this.ShowInLists((Guid)u.Attribute("id"));
						this.SetStatus((Guid)u.Attribute("id"), (UserStatus)Enum.Parse(typeof(UserStatus), (string)u.Attribute("status")));
					}
					break;
				case AppProtocol.Tables:
					// A table list for any room but the current one is ignored; for the current
					// room it replaces the shown tables and the tables-with-me set.
					if ((Guid)x.Attribute("room") == this.currentRoom)
					{
						this.tablesListView.Clear();
						this.tablesWithMe.Clear();
						foreach (XElement t in x.Elements("table")) this.ShowTable(t);
					}
					break;
				case AppProtocol.Table:
					this.ShowTable(x);
					break;
				case AppProtocol.Refused:
					(this.currentRoom == Guid.Empty ? this.chatPanelMain : this.chatPanelChannel).AppendSystemMessage((string)x.Attribute("text"));
					break;
			}
		}

		private void SetStatus(Guid id, UserStatus status)
		{
			// The status is stored even for users not shown yet, so rows that ShowUser draws later
			// start with it.
			this.statuses[id] = status;
			foreach (UsersListView list in new[] { this.usersOnlineList, this.usersInChannelList, this.favouriteUsersList, this.blackListedUsersList })
			{
				list.UpdatePlayerStatus(id, status);
			}
		}

		private void SetPersonalStatus(UserStatus status)
		{
			if (this.client != null)
			{
				// The message goes to everyone, and the enum is written as its member name, e.g.
				// "Away", which OnDataMessage parses back with Enum.Parse.
				this.SendData(Message.Everyone, Guid.Empty, AppProtocol.Status, new XElement("status",
					new XAttribute("user", this.client.UserId), new XAttribute("value", status)).ToString(SaveOptions.DisableFormatting));
			}
		}

		private void OnMenuFilePersonalStatusOnline(object sender, EventArgs e) { this.SetPersonalStatus(UserStatus.Online); }
		private void OnMenuFilePersonalStatusBusy(object sender, EventArgs e) { this.SetPersonalStatus(UserStatus.Busy); }
		private void OnMenuFilePersonalStatusBeRightBack(object sender, EventArgs e) { this.SetPersonalStatus(UserStatus.BeRightBack); }
		private void OnMenuFilePersonalStatusAway(object sender, EventArgs e) { this.SetPersonalStatus(UserStatus.Away); }
		private void OnMenuFilePersonalStatusOnPhone(object sender, EventArgs e) { this.SetPersonalStatus(UserStatus.OnPhone); }
		private void OnMenuFilePersonalStatusOnLunch(object sender, EventArgs e) { this.SetPersonalStatus(UserStatus.OnLunch); }

		private void OnSavingConversation(object sender, EventArgs e)
		{
			// Both chat panels share this handler; sender is the panel whose conversation is
			// saved.
			using (SaveFileDialog dialog = new SaveFileDialog())
			{
				dialog.Filter = "Pagine HTML (*.htm)|*.htm";
				dialog.FileName = "conversazione.htm";
				if (dialog.ShowDialog(this) == DialogResult.OK)
				{
					((ChatPanel)sender).SaveConversation(dialog.FileName);
				}
			}
		}

		#endregion

		#region Rooms

		private void AddRoom(Guid id, string name)
		{
			// The name is kept for EnterRoom, which titles the room tabs with it.
			this.roomNames[id] = name;
			this.channelsList.AddChannel(id, name);
		}

		/// <summary>
		/// Leaves the current room and enters another: its users, tables (asked of the game server) and chat.
		/// </summary>
		internal void EnterRoom(Guid roomId)
		{
			if (this.client == null || roomId == this.currentRoom) return;
			UserCollection users;
			// The room views are emptied before leaving, so they are already clear if the join
			// fails.
			this.usersInChannelList.Clear();
			this.tablesListView.Clear();
			this.tablesWithMe.Clear();
			this.autoEnableManager.UserInTable = false;
			this.chatPanelChannel.Clear();
			try
			{
				if (this.currentRoom != Guid.Empty) this.client.LeaveChannel(this.currentRoom);
				// currentRoom is Empty between leaving and joining, so a failed join leaves the
				// window in no room, matching the cleared views.
				this.currentRoom = Guid.Empty;
				users = this.client.JoinChannel(roomId);
			}
			catch (CommProtocolException)
			{
				this.Tell("La stanza non è più disponibile.");
				return;
			}
			this.currentRoom = roomId;
			foreach (IUser u in users)
			{
				// The names from the join reply are passed along, so members not yet in userNames
				// still get a row.
				this.ShowUser(this.usersInChannelList, u.UserId, u.Username);
			}
			string name = this.roomNames[roomId];
			this.tabRoomTables.Text = "Partite - " + name;
			this.tabRoomChat.Text = "Chat - " + name;
			this.chatPanelChannel.AppendSystemMessage("Sei nella stanza " + name + ".");
			this.tabUsers.SelectedTab = this.tabUsersInChannel;
			this.tabMainPanel.SelectedTab = this.tabRoomTables;
			// Tables are not part of the join reply; they are asked for with an "enter" message
			// carrying the room id and shown when a Tables message for this room arrives.
			this.SendToServer(AppProtocol.Tables, new XElement("enter", new XAttribute("room", roomId)));
		}

		#endregion

		#region Contacts

		private static List<string> LoadContacts(string valueName)
		{
			// A missing value reads as "" and empty entries are dropped, so "a;;b" gives two names
			// and no stored value gives an empty list.
			string names = (string)Registry.CurrentUser.GetValue(valueName, "");
			return names.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).ToList();
		}

		/// <summary>
		/// Shows a favourite or black-listed user: with its row of the online list when online, else offline.
		/// </summary>
		private void ShowContact(UsersListView list, string name)
		{
			// The id is the hash of the name, so an offline contact gets the same id its online
			// row has.
			Guid id = AppProtocol.UserGuid(name);
			// The backing list is chosen by comparing the control with favouriteUsersList; a name
			// not in it is not shown.
			if (!(list == this.favouriteUsersList ? this.favourites : this.blackList).Contains(name)) return;
			if (this.userNames.ContainsKey(id))
				this.ShowUser(list, id);
			else
				list.AddPlayer(id, name, -1, 0, 0, 0, UserSex.Undefined, string.Empty, UserStatus.Offline);
		}

		private void SetContact(List<string> names, string valueName, UsersListView list, string name, bool add)
		{
			// Removing first keeps a name from being listed twice when added again and moves it to
			// the end; the whole list is then rewritten to the registry.
			names.Remove(name);
			list.RemovePlayer(AppProtocol.UserGuid(name));
			if (add)
			{
				names.Add(name);
				this.ShowContact(list, name);
			}
			Registry.CurrentUser.SetValue(valueName, string.Join(";", names));
		}

		/// <summary>
		/// The user chosen in the users tab shown, or null (and the user is told) when none is.
		/// </summary>
		private string ChosenUser(out Guid id)
		{
			// The shown tab's first control is taken as its user list; chosen copies id because a
			// lambda cannot capture an out parameter.
			Guid chosen = id = ((UsersListView)this.tabUsers.SelectedTab.Controls[0]).SelectedUserId;
			string name;
			if (!this.userNames.TryGetValue(id, out name))
			{
				// An offline contact is found by matching the hash of each saved name against the
				// selected id.
				name = this.favourites.Concat(this.blackList).FirstOrDefault(n => AppProtocol.UserGuid(n) == chosen);
			}
			if (name == null)
			{
				this.Tell("Scegli prima un utente nella lista.");
			}
			return name;
		}

		private void OnMenuContactsSendInstantMessage(object sender, EventArgs e)
		{
			Guid id;
			string name = this.ChosenUser(out id);
			if (name != null) this.SendInstantMessage(id, name);
		}

		private void OnMenuContactsAddToFavorites(object sender, EventArgs e) { this.OnMenuContacts(this.favourites, FavouritesKeyName, this.favouriteUsersList, true); }
		private void OnMenuContactsRemoveFromFavorites(object sender, EventArgs e) { this.OnMenuContacts(this.favourites, FavouritesKeyName, this.favouriteUsersList, false); }
		private void OnMenuContactsAddToBlackList(object sender, EventArgs e) { this.OnMenuContacts(this.blackList, BlackListKeyName, this.blackListedUsersList, true); }
		private void OnMenuContactsRemoveFromBlackList(object sender, EventArgs e) { this.OnMenuContacts(this.blackList, BlackListKeyName, this.blackListedUsersList, false); }

		private void OnMenuContacts(List<string> names, string valueName, UsersListView list, bool add)
		{
			Guid id;
			string name = this.ChosenUser(out id);
			if (name != null) this.SetContact(names, valueName, list, name, add);
		}

		private void OnMenuContactsViewProfile(object sender, EventArgs e)
		{
			Guid id;
			string name = this.ChosenUser(out id);
			if (name != null) this.ShowProfile(name);
		}

		private void ShowProfile(string name)
		{
			this.OpenSitePage("profilo/?utente=" + Uri.EscapeDataString(name));
		}

		private void OnMenuViewMyProfile(object sender, EventArgs e)
		{
			if (this.client != null) this.ShowProfile(this.userName); else this.OpenSitePage("profilo/");
		}

		private void SendInstantMessage(Guid id, string name)
		{
			if (!this.userNames.ContainsKey(id))
			{
				this.Tell(name + " non è in linea.");
				return;
			}
			// -1 leaves the single box unmasked.
			string[] text = InputDialog.Ask(this, "Messaggio istantaneo a " + name, -1, "Messaggio");
			if (text != null && text[0].Trim().Length > 0)
			{
				this.SendInstantMessage(id, name, text[0]);
			}
		}

		internal void SendInstantMessage(Guid id, string name, string text)
		{
			// The text is XML-escaped before sending, e.g. "<b>" goes as "&lt;b&gt;", while the
			// local echo shows it as typed; nothing is echoed when not connected.
			if (this.SendData(id, Guid.Empty, AppProtocol.InstantMessage, SecurityElement.Escape(text)))
			{
				this.chatPanelMain.AppendSystemMessage("Messaggio privato inviato a " + name + ": " + text);
			}
		}

		internal void SendTrill(Guid id, string name)
		{
			if (!this.userNames.ContainsKey(id))
			{
				this.Tell(name + " non è in linea.");
			}
			else if (this.SendData(id, Guid.Empty, AppProtocol.Trill, string.Empty))
			{
				this.chatPanelMain.AppendSystemMessage("Trillo inviato a " + name + ".");
			}
		}

		#endregion

		#region Tables

		/// <summary>
		/// Shows a table of the current room; a table of another room where the user now sits makes it enter that room.
		/// </summary>
		private void ShowTable(XElement table)
		{
			Guid id = (Guid)table.Attribute("id"), room = (Guid)table.Attribute("room");
			// Seats are read in AppProtocol.Seats order, n, e, s, w, so seats[0] is North; a
			// missing seat attribute gives null.
			string[] seats = AppProtocol.Seats.Select(s => (string)table.Attribute(s)).ToArray();
			// The user counts as at the table when their name is in a seat or in the
			// comma-separated observers list.
			bool withMe = seats.Contains(this.userName) || ((string)table.Attribute("observers")).Split(',').Contains(this.userName);
			if (room != this.currentRoom)
			{
				// A table of another room matters only when the user is at it; the window then
				// moves to that room, which asks for its tables again.
				if (withMe) this.EnterRoom(room);
				return;
			}
			this.tablesListView.AddTable(id, (string)table.Attribute("name"), seats[0], seats[1], seats[2], seats[3]);
			// Tracking each table lets an update that no longer lists the user at this table drop
			// it, and UserInTable follows whether any table remains.
			if (withMe) this.tablesWithMe.Add(id); else this.tablesWithMe.Remove(id);
			this.autoEnableManager.UserInTable = this.tablesWithMe.Count > 0;
		}

		private Guid SelectedTable()
		{
			Guid id = this.tablesListView.SelectedTableId;
			// Callers test for Guid.Empty to skip sending.
			if (id == Guid.Empty) this.Tell("Scegli prima un tavolo nella lista delle partite.");
			return id;
		}

		private void OnMenuActionsCreateMatch(object sender, EventArgs e)
		{
			if (this.currentRoom == Guid.Empty)
				this.Tell("Entra prima in una stanza.");
			else
				this.SendToServer(AppProtocol.CreateTable, new XElement("create", new XAttribute("room", this.currentRoom)));
		}

		private void Sit(int seat)
		{
			Guid table = this.SelectedTable();
			if (table != Guid.Empty)
			{
				// The seat index picks the attribute name, e.g. Sit(2) sends seat="s" (South).
				this.SendToServer(AppProtocol.Sit, new XElement("sit", new XAttribute("table", table), new XAttribute("seat", AppProtocol.Seats[seat])));
			}
		}

		private void OnMenuActionsPlayNorth(object sender, EventArgs e) { this.Sit(0); }
		private void OnMenuActionsPlayEast(object sender, EventArgs e) { this.Sit(1); }
		private void OnMenuActionsPlaySouth(object sender, EventArgs e) { this.Sit(2); }
		private void OnMenuActionsPlayWest(object sender, EventArgs e) { this.Sit(3); }

		private void OnMenuActionsObserveMatch(object sender, EventArgs e)
		{
			Guid table = this.SelectedTable();
			if (table != Guid.Empty)
			{
				this.SendToServer(AppProtocol.Observe, new XElement("observe", new XAttribute("table", table)));
			}
		}

		/// <summary>
		/// Asks the server for the match left while seated (command 69) and sits there again.
		/// </summary>
		private void OnRetrieveStoredMatches(object sender, EventArgs e)
		{
			if (this.client == null) return;
			int position;
			// position is used below as an index into AppProtocol.Seats, so it is expected from 0
			// to 3; Guid.Empty means no suspended match.
			Guid match = this.client.GetLeavedMatch(this.userName, out position);
			if (match == Guid.Empty)
			{
				this.Tell("Non hai partite sospese.");
				return;
			}
			// The match is rejoined with the same Sit message a seat chosen from the menu sends.
			this.SendToServer(AppProtocol.Sit, new XElement("sit", new XAttribute("table", match), new XAttribute("seat", AppProtocol.Seats[position])));
		}

		#endregion
	}
}
