/*
 * Main window of the card club client: it holds the controls set up by InitializeComponent and
 * handles the menu, toolbar and tray-icon commands that need no connection. Most commands open a
 * page of the club's site: OpenSitePage builds the address from the SiteAddress setting, and
 * OpenInBrowser hands it to the shell and shows a warning if that fails. The View items keep a
 * checked menu entry and the visibility of a bar in step. The emoticon button flips a per-user
 * registry value that ChatPanel also reads. On load the splash is closed and the window is put in
 * its disconnected state through the AutoEnable extender.
 */
using System;
using System.ComponentModel;
using System.Configuration;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;
using VelveMex.LorraNor.ClientApplication.Controls;
using VelveMex.LorraNor.ClientApplication.Properties;

namespace VelveMex.LorraNor.ClientApplication
{
	partial class LorraNorMainWnd
	{
		/// <summary>
		/// The value ChatPanel reads (directly under HKEY_CURRENT_USER) to show emoticons.
		/// </summary>
		private const string EmoticonsKeyName = "Software\\LorraNor.it\\LorraNor\\General\\Emoticons";

		private ColorDialog colorDialog1;
		private ContextMenuStrip ctxMenuNotifyIcon, ctxMenuTables;
		private Controls.ChannelsListView channelsList;
		private Controls.ChatPanel chatPanelChannel, chatPanelMain;
		private Controls.TablesListView tablesListView;
		private Controls.UsersListView blackListedUsersList, favouriteUsersList, usersInChannelList, usersOnlineList;
		/// <summary>
		/// Extender that enables or disables registered controls from its Connected and UserInTable
		/// flags; the tests show an OnlyWhenUserNotInTable item enabled only while connected and
		/// not at a table.
		/// </summary>
		private Extenders.AutoEnable autoEnableManager;
		/// <summary>
		/// Shows a hovered item's status message in the status bar and puts the previous text back
		/// on leave, unless the text was changed while the item was hovered.
		/// </summary>
		private Extenders.StatusMessage statusMessage1;
		private FontDialog fontDialog1;
		private IContainer components;
		private MenuStrip menuStripMain;
		private NotifyIcon notifyIconMain;
		private SplitContainer splitContainer1;
		private StatusStrip statusStrip;
		private TabControl tabMainPanel, tabUsers;
		private TabPage tabBlackListUsers, tabFavoriteUsers, tabMainRoomChat, tabRoomChat, tabRoomTables, tabUsersInChannel,
			tabUsersOnline;
		private TableLayoutPanel tableLayoutPanel1, tableLayoutPanel2;
		private ToolStrip toolStripMain;
		private ToolStripButton EmoticonStripButton, TodaytoolStripButton, helpToolStripButton,
			retrieveStoredMatchesToolStripButton, toolStripConnect, toolStripCreateMatch, toolStripDisconnect,
			toolStripGoToCommunity, toolStripGoToFindFriends, toolStripGoToHomePage, toolStripGoToMyMessages,
			toolStripGoToMyProfile, toolStripOptions, toolStripRanking;
		private ToolStripMenuItem aPranzoToolStripMenuItem, aPranzoToolStripMenuItem1, accediToolStripMenuItem,
			aggiungiAListaNeraToolStripMenuItem, aggiungiAiPreferitiToolStripMenuItem,
			alTelefonoToolStripMenuItem, alTelefonoToolStripMenuItem1, apriLorraNorToolStripMenuItem,
			azioniToolStripMenuItem, barraDiStatoToolStripMenuItem, barreDegliStrumentiToolStripMenuItem,
			classificaToolStripMenuItem, classificheToolStripMenuItem, commentiESuggerimentiToolStripMenuItem,
			communityToolStripMenuItem, contattiToolStripMenuItem, creaTavoloToolStripMenuItem,
			creaUnaPartitaDueGiocatoriToolStripMenuItem, disconnettiToolStripMenuItem,
			esciDaLorraNorToolStripMenuItem, forumToolStripMenuItem, giocaComeEstToolStripMenuItem,
			giocaComeEstToolStripMenuItem1, giocaComeNordToolStripMenuItem, giocaComeNordToolStripMenuItem1,
			giocaComeOvestToolStripMenuItem, giocaComeOvestToolStripMenuItem1, giocaComeSudToolStripMenuItem,
			giocaComeSudToolStripMenuItem1, homePageDiLorraNorToolStripMenuItem,
			homePageDiLorraNorToolStripMenuItem1, iMieiMessaggiToolStripMenuItem,
			iMieiMessaggiToolStripMenuItem1, inLineaToolStripMenuItem, inLineaToolStripMenuItem1,
			informazioniSuLorraNorToolStripMenuItem, inviaUnMessaggioIstantaneoToolStripMenuItem,
			inviaUnMessaggioIstantaneoToolStripMenuItem1, leRegoleDiBurraToolStripMenuItem,
			listaNeraToolStripMenuItem, lorraNorTodayToolStripMenuItem, mnuFile, mnuFileConnect,
			mnuFileDisconnect, mnuFileExit, nonAlComputerToolStripMenuItem, nonAlComputerToolStripMenuItem1,
			occupatoToolStripMenuItem, occupatoToolStripMenuItem1, opzioniToolStripMenuItem,
			osservaLaPartitaToolStripMenuItem, osservaToolStripMenuItem, partiteSospeseToolStripMenuItem,
			regoleDelGiocoToolStripMenuItem, richiediAssistenzaToolStripMenuItem,
			rimuoviDaiPreferitiToolStripMenuItem, rimuoviDallaListaNeraToolStripMenuItem,
			schedaPersonaleToolStripMenuItem, sommarioToolStripMenuItem, statoPersonaleToolStripMenuItem,
			statoPersonaleToolStripMenuItem1, strumentiToolStripMenuItem, supportoTecnicoToolStripMenuItem,
			toolStripMenuItem2, tornoSubitoToolStripMenuItem, tornoSubitoToolStripMenuItem1,
			trovaAmiciToolStripMenuItem, utentiPreferitiToolStripMenuItem, vaiAToolStripMenuItem,
			visualizzToolStripMenuItem, visualizzaIlProfiloUtenteToolStripMenuItem, visualizzaToolStripMenuItem,
			verificaDisponibilitàAggiornamentiToolStripMenuItem;
		private ToolStripSeparator toolStripMenuItem1, toolStripMenuItem10, toolStripMenuItem11, toolStripMenuItem12,
			toolStripMenuItem13, toolStripMenuItem14, toolStripMenuItem15, toolStripMenuItem16,
			toolStripMenuItem17, toolStripMenuItem18, toolStripMenuItem19, toolStripMenuItem20,
			toolStripMenuItem21, toolStripMenuItem22, toolStripMenuItem3, toolStripMenuItem4,
			toolStripMenuItem5, toolStripMenuItem6, toolStripMenuItem7, toolStripMenuItem8, toolStripMenuItem9,
			toolStripSeparator1, toolStripSeparator2, toolStripSeparator3, toolStripSeparator4;
		private ToolStripStatusLabel mainStatusLabel, usersOnlineStatusLabel;
		private WebBrowser webBanner, webRadio;

		public LorraNorMainWnd()
		{
			this.InitializeComponent();
			// InitializeComponent must run first because it creates every control touched here;
			// the two entries start checked to match the toolbar and status bar being shown,
			// because their handlers flip Checked and copy it to Visible.
			this.barreDegliStrumentiToolStripMenuItem.Checked = true;
			this.barraDiStatoToolStripMenuItem.Checked = true;
			this.InitializeConnection();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (this.components != null))
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// The club's site (setting SiteAddress of the program's config file).
		/// </summary>
		internal static Uri SiteAddress
		{
			// A new Uri is parsed from the setting on each read; an absent setting makes the Uri
			// constructor throw ArgumentNullException, and a malformed one throws
			// UriFormatException.
			get { return new Uri(ConfigurationManager.AppSettings["SiteAddress"]); }
		}

		private void LorraNorMainWnd_Load(object sender, EventArgs e)
		{
			// Closing the splash here keeps it on screen until the main window has finished
			// loading.
			SplashHelper.Close();
			this.SetDisconnectedState();
			this.ShowEmoticonsState();
		}

		/// <summary>
		/// Status bar and AutoEnable state of a window with no connection.
		/// </summary>
		private void SetDisconnectedState()
		{
			// UserInTable is cleared along with Connected so OnlyWhenUserNotInTable items start
			// from a clean state; the tests then find Connect enabled and Disconnect disabled.
			this.autoEnableManager.UserInTable = false;
			this.autoEnableManager.Connected = false;
			this.mainStatusLabel.Text = "Disconnesso.";
			this.usersOnlineStatusLabel.Text = "Utenti online: -";
		}

		/// <summary>
		/// Opens a page of the club's site (relative to SiteAddress) in the default browser.
		/// </summary>
		internal void OpenSitePage(string page)
		{
			// The page is resolved by the Uri rules: a base ending in '/club/' with 'forum/' gives
			// '/club/forum/', while a base ending in '/club' without the slash gives '/forum/'. An
			// empty page, as the home page command passes, yields the base itself.
			this.OpenInBrowser(new Uri(SiteAddress, page).ToString());
		}

		internal void OpenInBrowser(string address)
		{
			try
			{
				// The address goes to the shell, so it can be a web address or a local file such
				// as a saved match; only Win32Exception is turned into a warning, and any other
				// exception reaches the caller.
				Process.Start(address);
			}
			catch (Win32Exception ex)
			{
				MessageBox.Show(this, "Impossibile aprire la pagina " + address + "\n(" + ex.Message + ")",
					"LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		#region File

		private void OnMenuFileGoToHomePage(object sender, EventArgs e) { this.OpenSitePage(""); }
		private void OnMenuFileGoToMyMessages(object sender, EventArgs e) { this.OpenSitePage("messaggi/"); }
		private void OnMenuFileGoToCommunity(object sender, EventArgs e) { this.OpenSitePage("community/"); }
		private void OnMenuFileGoToForum(object sender, EventArgs e) { this.OpenSitePage("forum/"); }
		private void OnMenuFileGoToFindFriends(object sender, EventArgs e) { this.OpenSitePage("community/amici/"); }
		private void OnMenuFileGoToRanking(object sender, EventArgs e) { this.OpenSitePage("classifiche/"); }

		private void OnMenuFileExit(object sender, EventArgs e)
		{
			this.Close();
		}

		#endregion

		#region View

		private void OnMenuViewToolbar(object sender, EventArgs e)
		{
			// Checked is flipped here and then copied to Visible, so the menu entry and the
			// toolbar change together.
			this.barreDegliStrumentiToolStripMenuItem.Checked = !this.barreDegliStrumentiToolStripMenuItem.Checked;
			this.toolStripMain.Visible = this.barreDegliStrumentiToolStripMenuItem.Checked;
		}

		private void OnMenuViewStatusbar(object sender, EventArgs e)
		{
			this.barraDiStatoToolStripMenuItem.Checked = !this.barraDiStatoToolStripMenuItem.Checked;
			this.statusStrip.Visible = this.barraDiStatoToolStripMenuItem.Checked;
		}

		private void OnMenuViewRanking(object sender, EventArgs e) { this.OpenSitePage("classifiche/classifica.htm"); }

		private void OnMenuViewFavorites(object sender, EventArgs e)
		{
			this.tabUsers.SelectedTab = this.tabFavoriteUsers;
		}

		private void OnMenuViewBlackList(object sender, EventArgs e)
		{
			this.tabUsers.SelectedTab = this.tabBlackListUsers;
		}

		private void lorraNorTodayToolStripMenuItem_Click(object sender, EventArgs e) { this.OpenSitePage("today/"); }

		private void TodaytoolStripButton_Click(object sender, EventArgs e)
		{
			this.lorraNorTodayToolStripMenuItem_Click(sender, e);
		}

		#endregion

		#region Actions, tools

		private void visualizzToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// The dialog is disposed when the using block ends; the chosen file, by default a
			// saved .htm or .html match, is opened through the shell like a web page.
			using (OpenFileDialog dialog = new OpenFileDialog())
			{
				dialog.Title = "Visualizza una partita salvata";
				dialog.Filter = "Partite salvate (*.htm;*.html)|*.htm;*.html|Tutti i file (*.*)|*.*";
				if (dialog.ShowDialog(this) == DialogResult.OK)
				{
					this.OpenInBrowser(dialog.FileName);
				}
			}
		}

		private void OnMenuToolsOptions(object sender, EventArgs e)
		{
			// The font dialog and the colour dialog are shown one after the other; cancelling one
			// keeps that setting and still offers the other.
			if (this.fontDialog1.ShowDialog(this) == DialogResult.OK)
			{
				ChatPanel.ChatFontName = this.fontDialog1.Font.Name;
				ChatPanel.ChatFontSize = this.fontDialog1.Font.SizeInPoints;
			}
			if (this.colorDialog1.ShowDialog(this) == DialogResult.OK)
			{
				Color c = this.colorDialog1.Color;
				// Only red, green and blue are kept, two hex digits each: RGB 128,0,0 gives
				// '#800000'. The alpha channel is dropped.
				ChatPanel.ChatFontColor = string.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B);
			}
		}

		private static bool EmoticonsEnabled
		{
			// A missing value counts as enabled. SetValue stores a bool as its text 'True' or
			// 'False', which Convert.ToBoolean reads back.
			get { return Convert.ToBoolean(Registry.CurrentUser.GetValue(EmoticonsKeyName, true)); }
		}

		private void EmoticonStripButton_Click(object sender, EventArgs e)
		{
			// The negated value is written first, and the button is then refreshed from the
			// registry, so the button shows what ChatPanel will read.
			Registry.CurrentUser.SetValue(EmoticonsKeyName, !EmoticonsEnabled);
			this.ShowEmoticonsState();
		}

		private void ShowEmoticonsState()
		{
			bool enabled = EmoticonsEnabled;
			this.EmoticonStripButton.Image = enabled ? Resources.EmoticonEnable : Resources.EmoticonDisable;
			// The text names what a click will do: with emoticons on, it offers to turn them off.
			this.EmoticonStripButton.Text = enabled ? "Disattiva le emoticon" : "Attiva le emoticon";
		}

		#endregion

		#region Help

		private void OnMenuHelpSummary(object sender, EventArgs e) { this.OpenSitePage("aiuto/"); }
		private void OnMenuHelpRulesOfGame(object sender, EventArgs e) { this.OpenSitePage("aiuto/regole.htm"); }
		private void OnMenuHelpTechnicalSupport(object sender, EventArgs e) { this.OpenSitePage("aiuto/supporto.htm"); }
		private void OnMenuHelpSuggestions(object sender, EventArgs e) { this.OpenSitePage("aiuto/suggerimenti.htm"); }
		/// <summary>
		/// The running ProductVersion goes into the versione query parameter of the update page.
		/// </summary>
		private void OnMenuHelpCheckForUpdates(object sender, EventArgs e) { this.OpenSitePage("aggiornamenti/?versione=" + Application.ProductVersion); }
		private void richiediAssistenzaToolStripMenuItem_Click(object sender, EventArgs e) { this.OpenSitePage("aiuto/assistenza.htm"); }
		private void leRegoleDiBurraToolStripMenuItem_Click(object sender, EventArgs e) { this.OpenSitePage("regole/"); }

		private void OnMenuHelpAbout(object sender, EventArgs e)
		{
			MessageBox.Show(this, Application.ProductName + " " + Application.ProductVersion +
				"\nIl club di carte online.", "Informazioni su LorraNor",
				MessageBoxButtons.OK, MessageBoxIcon.Information);
		}

		#endregion

		#region Notification icon

		private void apriLorraNorToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// Show brings back a hidden window. A minimized one is restored to Normal while a
			// maximized one stays maximized, and Activate then brings the window to the front.
			this.Show();
			if (this.WindowState == FormWindowState.Minimized)
			{
				this.WindowState = FormWindowState.Normal;
			}
			this.Activate();
		}

		#endregion
	}
}
