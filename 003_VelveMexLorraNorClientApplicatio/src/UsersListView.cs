/*
 * Shows a sortable table of players in a WinForms control, one row per user keyed by a Guid stored
 * in the row's Tag, with a right-click menu that raises one event per action for the selected
 * user. Callers add, update, remove and clear rows through public methods that first move onto the
 * UI thread with Invoke, then find the row by a linear search over the table model. Each row's
 * cells follow the CELL_ index constants, which must match the column order built in
 * InitializeComponent. The status cell's Tag also carries an integer user key. Two private helpers
 * turn status and fidelity values into images and tooltip text.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using VelveMex.LorraNor.ClientApplication.Controls.Properties;
using XPTable.Models;
using XPTable.Editors;

using VelveMex.LorraNor.ClientApplication;

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	public class UsersListView : UserControl
	{	
		// Cells Indexes
		private static int CELL_IMAGE_STATUS = 0;
		/// <summary>
		/// These indexes address cells inside a row, so they must follow both the order AddPlayer
		/// appends cells and the order columns are added to colModelUsers; the three orders agree
		/// today.
		/// </summary>
		private static int CELL_USERNAME = 1;
		private static int CELL_FIDELITY = 2;
		private static int CELL_SCORE = 3;
		private static int CELL_PLAYEDMATCHES = 4;
		private static int CELL_SEX = 5;
		private static int CELL_PROVINCE = 6;

		// The Stato personale captions of Busy, BeRightBack, Away, OnPhone and OnLunch, in that order.
		private static readonly string[] PersonalStatusCaptions = { "Occupato", "Torno subito", "Non al computer", "Al telefono", "A pranzo" };
		
		// Events
		public event UsersListEventHandler SendPrivateMessageClick;
		public event UsersListEventHandler SendTrillClick;
		public event UsersListEventHandler AddToFavouritesClick;
		public event UsersListEventHandler RemoveFromFavouritesClick;
		public event UsersListEventHandler AddToBlackListClick;
		public event UsersListEventHandler RemoveFromBlackListClick;
		public event UsersListEventHandler ShowProfileClick;
		public event UsersListEventHandler JoinUserTableClick;
		
		/// <summary>
		/// Static, so it is one lock object shared by every instance of the control; only
		/// GetIndexOf takes it.
		/// </summary>
		private static object syncRoot = new Object();

		/// <summary>
		/// The displayed table; it reads its rows from tblModelUsers and its columns from
		/// colModelUsers, both wired up in InitializeComponent.
		/// </summary>
		private XPTable.Models.Table tblUsers;
		private XPTable.Models.ColumnModel colModelUsers;
		/// <summary>
		/// Holds the rows themselves; every public mutator edits this model, and each row's Tag
		/// must be a Guid because GetIndexOf unboxes it without a check.
		/// </summary>
		private XPTable.Models.TableModel tblModelUsers;
		private XPTable.Models.ImageColumn colUserImage;
		private XPTable.Models.TextColumn colUserName;
		private XPTable.Models.NumberColumn colScore;
		private XPTable.Models.NumberColumn colPlayedMatches;
		private XPTable.Models.ImageColumn colSex;
		private XPTable.Models.TextColumn colProvince;
		private XPTable.Models.ImageColumn colFidelity;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ContextMenuStrip ctxMenuUsers;
		private System.Windows.Forms.ToolStripMenuItem sendPrivateMessageMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem3;
		private System.Windows.Forms.ToolStripMenuItem addToFavouritesMenuItem;
		private System.Windows.Forms.ToolStripMenuItem removeFromFavouritesMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem2;
		private System.Windows.Forms.ToolStripMenuItem addToBlackListMenuItem;
		private System.Windows.Forms.ToolStripMenuItem removeFromBlackListMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem showProfileMenuItem;
		private System.Windows.Forms.ToolStripMenuItem sendTrillMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem4;
		private System.Windows.Forms.ToolStripMenuItem joinUserTableMenuItem;

		#region Codice generato da designer

		/// <summary>
		/// The components container owns the context menu, so disposing it here also releases the
		/// menu and its items.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Builds the context menu, the table and its seven columns. The score and province columns
		/// are created hidden, which is why the width calculation in OnLayout and OnResize leaves
		/// them out. The control's own ContextMenuStrip is set to the menu, so a right click
		/// anywhere on the control opens it.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.ctxMenuUsers = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.sendPrivateMessageMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.sendTrillMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem3 = new System.Windows.Forms.ToolStripSeparator();
			this.addToFavouritesMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.removeFromFavouritesMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem2 = new System.Windows.Forms.ToolStripSeparator();
			this.addToBlackListMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.removeFromBlackListMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
			this.showProfileMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tblUsers = new XPTable.Models.Table();
			this.colModelUsers = new XPTable.Models.ColumnModel();
			this.colUserImage = new XPTable.Models.ImageColumn();
			this.colUserName = new XPTable.Models.TextColumn();
			this.colFidelity = new XPTable.Models.ImageColumn();
			this.colScore = new XPTable.Models.NumberColumn();
			this.colPlayedMatches = new XPTable.Models.NumberColumn();
			this.colSex = new XPTable.Models.ImageColumn();
			this.colProvince = new XPTable.Models.TextColumn();
			this.tblModelUsers = new XPTable.Models.TableModel();
			this.toolStripMenuItem4 = new System.Windows.Forms.ToolStripSeparator();
			this.joinUserTableMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.ctxMenuUsers.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.tblUsers)).BeginInit();
			this.SuspendLayout();
			// 
			// ctxMenuUsers
			// 
			this.ctxMenuUsers.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
				this.sendPrivateMessageMenuItem,
				this.sendTrillMenuItem,
				this.toolStripMenuItem3,
				this.addToFavouritesMenuItem,
				this.removeFromFavouritesMenuItem,
				this.toolStripMenuItem2,
				this.addToBlackListMenuItem,
				this.removeFromBlackListMenuItem,
				this.toolStripMenuItem1,
				this.showProfileMenuItem,
				this.toolStripMenuItem4,
				this.joinUserTableMenuItem});
			this.ctxMenuUsers.Name = "ctxMenuUsers";
			this.ctxMenuUsers.Size = new System.Drawing.Size(232, 226);
			// 
			// sendPrivateMessageMenuItem
			// 
			this.sendPrivateMessageMenuItem.Name = "sendPrivateMessageMenuItem";
			this.sendPrivateMessageMenuItem.Size = new System.Drawing.Size(231, 22);
			this.sendPrivateMessageMenuItem.Text = "Invia un messaggio istantaneo";
			this.sendPrivateMessageMenuItem.Click += new System.EventHandler(this.OnSendPrivateMessageMenuItemClick);
			// 
			// sendTrillMenuItem
			// 
			this.sendTrillMenuItem.Name = "sendTrillMenuItem";
			this.sendTrillMenuItem.Size = new System.Drawing.Size(231, 22);
			this.sendTrillMenuItem.Text = "Invia un trillo";
			this.sendTrillMenuItem.Click += new System.EventHandler(this.OnSendTrillMenuItemClick);
			// 
			// toolStripMenuItem3
			// 
			this.toolStripMenuItem3.Name = "toolStripMenuItem3";
			this.toolStripMenuItem3.Size = new System.Drawing.Size(228, 6);
			// 
			// addToFavouritesMenuItem
			// 
			this.addToFavouritesMenuItem.Name = "addToFavouritesMenuItem";
			this.addToFavouritesMenuItem.Size = new System.Drawing.Size(231, 22);
			this.addToFavouritesMenuItem.Text = "Aggiungi ai preferiti";
			this.addToFavouritesMenuItem.Click += new System.EventHandler(this.OnAddToFavouritesMenuItemClick);
			// 
			// removeFromFavouritesMenuItem
			// 
			this.removeFromFavouritesMenuItem.Name = "removeFromFavouritesMenuItem";
			this.removeFromFavouritesMenuItem.Size = new System.Drawing.Size(231, 22);
			this.removeFromFavouritesMenuItem.Text = "Rimuovi dai preferiti";
			this.removeFromFavouritesMenuItem.Click += new System.EventHandler(this.OnRemoveFromFavouritesMenuItemClick);
			// 
			// toolStripMenuItem2
			// 
			this.toolStripMenuItem2.Name = "toolStripMenuItem2";
			this.toolStripMenuItem2.Size = new System.Drawing.Size(228, 6);
			// 
			// addToBlackListMenuItem
			// 
			this.addToBlackListMenuItem.Name = "addToBlackListMenuItem";
			this.addToBlackListMenuItem.Size = new System.Drawing.Size(231, 22);
			this.addToBlackListMenuItem.Text = "Aggiungi alla lista nera";
			this.addToBlackListMenuItem.Click += new System.EventHandler(this.OnAddToBlackListMenuItemClick);
			// 
			// removeFromBlackListMenuItem
			// 
			this.removeFromBlackListMenuItem.Name = "removeFromBlackListMenuItem";
			this.removeFromBlackListMenuItem.Size = new System.Drawing.Size(231, 22);
			this.removeFromBlackListMenuItem.Text = "Rimuovi dalla lista nera";
			this.removeFromBlackListMenuItem.Click += new System.EventHandler(this.OnRemoveFromBlackListMenuItemClick);
			// 
			// toolStripMenuItem1
			// 
			this.toolStripMenuItem1.Name = "toolStripMenuItem1";
			this.toolStripMenuItem1.Size = new System.Drawing.Size(228, 6);
			// 
			// showProfileMenuItem
			// 
			this.showProfileMenuItem.Name = "showProfileMenuItem";
			this.showProfileMenuItem.Size = new System.Drawing.Size(231, 22);
			this.showProfileMenuItem.Text = "Visualizza profilo";
			this.showProfileMenuItem.Click += new System.EventHandler(this.OnShowProfileMenuItemClick);
			// 
			// tblUsers
			// 
			this.tblUsers.AlternatingRowColor = System.Drawing.Color.FromArgb(255, 240, 234);
			this.tblUsers.ColumnModel = this.colModelUsers;
			this.tblUsers.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tblUsers.EnableToolTips = true;
			this.tblUsers.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tblUsers.FullRowSelect = true;
			this.tblUsers.HeaderFont = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tblUsers.Location = new System.Drawing.Point(0, 0);
			this.tblUsers.Name = "tblUsers";
			this.tblUsers.NoItemsText = "Non ci sono utenti da visualizzare.";
			this.tblUsers.Size = new System.Drawing.Size(330, 168);
			this.tblUsers.SortedColumnBackColor = System.Drawing.Color.Transparent;
			this.tblUsers.TabIndex = 1;
			this.tblUsers.TableModel = this.tblModelUsers;
			this.tblUsers.Text = "table1";
			// 
			// colModelUsers
			// 
			this.colModelUsers.Columns.AddRange(new XPTable.Models.Column[] {
				this.colUserImage,
				this.colUserName,
				this.colFidelity,
				this.colScore,
				this.colPlayedMatches,
				this.colSex,
				this.colProvince});
			// 
			// colUserImage
			// 
			this.colUserImage.ToolTipText = "Stato del giocatore";
			this.colUserImage.Width = 20;
			// 
			// colUserName
			// 
			this.colUserName.Editable = false;
			this.colUserName.Text = "Nickname";
			this.colUserName.ToolTipText = "Nickname";
			this.colUserName.Width = 65;
			// 
			// colFidelity
			// 
			this.colFidelity.Text = "Affidabilità";
			this.colFidelity.Width = 65;
			// 
			// colScore
			// 
			this.colScore.Editable = false;
			this.colScore.Text = "Punti";
			this.colScore.ToolTipText = "Punti";
			this.colScore.Width = 40;
			this.colScore.Visible = false;
			// 
			// colPlayedMatches
			// 
			this.colPlayedMatches.Editable = false;
			this.colPlayedMatches.Text = "PG";
			this.colPlayedMatches.ToolTipText = "Partite giocate";
			this.colPlayedMatches.Width = 40;
			// 
			// colSex
			// 
			this.colSex.Text = "S";
			this.colSex.ToolTipText = "Sesso";
			this.colSex.Width = 20;
			// 
			// colProvince
			// 
			this.colProvince.Editable = false;
			this.colProvince.Text = "PR";
			this.colProvince.ToolTipText = "Provincia";
			this.colProvince.Width = 25;
			this.colProvince.Visible = false;
			// 
			// tblModelUsers
			// 
			this.tblModelUsers.RowHeight = 20;
			// 
			// toolStripMenuItem4
			// 
			this.toolStripMenuItem4.Name = "toolStripMenuItem4";
			this.toolStripMenuItem4.Size = new System.Drawing.Size(228, 6);
			// 
			// joinUserTableMenuItem
			// 
			this.joinUserTableMenuItem.Name = "joinUserTableMenuItem";
			this.joinUserTableMenuItem.Size = new System.Drawing.Size(231, 22);
			this.joinUserTableMenuItem.Text = "Unisciti al tavolo";
			this.joinUserTableMenuItem.Click += new System.EventHandler(this.OnJoinUserTableMenuItemClick);
			// 
			// UsersListView
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.BurlyWood;
			this.ContextMenuStrip = this.ctxMenuUsers;
			this.Controls.Add(this.tblUsers);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.Margin = new System.Windows.Forms.Padding(0);
			this.Name = "UsersListView";
			this.Size = new System.Drawing.Size(330, 168);
			this.ctxMenuUsers.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.tblUsers)).EndInit();
			this.ResumeLayout(false);
		}

		#endregion

		#region Proprietà

		/// <summary>
		/// Returns the Guid from the Tag of the first selected row, or Guid.Empty when nothing is
		/// selected.
		/// </summary>
		public Guid SelectedUserId 
		{
			get
			{
				Guid retValue = Guid.Empty;

				if (tblModelUsers.Selections.SelectedItems.Length > 0)
				{
					XPTable.Models.Row row = tblModelUsers.Selections.SelectedItems[0];										
					retValue = (Guid)row.Tag;
				}

				return retValue;
			}
		}

		/// <summary>
		/// Returns the integer key kept in the status cell's Tag of the first selected row, or -1
		/// when nothing is selected; a row added through the two-argument AddPlayer also yields -1.
		/// </summary>
		public int SelectedUserKey
		{
			get
			{
				int retValue = -1;

				if (tblModelUsers.Selections.SelectedItems.Length > 0)
				{					
					retValue = System.Convert.ToInt32(tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);
				}

				return retValue;
			}
		}

		/// <summary>
		/// Each of these Enabled properties reads and writes the Enabled flag of one context-menu
		/// item; a disabled item cannot be clicked, so its matching event is not raised.
		/// </summary>
		public bool SendPrivateMessageEnabled
		{
			get {return this.sendPrivateMessageMenuItem.Enabled;}
			set {this.sendPrivateMessageMenuItem.Enabled = value;}
		}

		public bool SendTrillEnabled
		{
			get {return this.sendTrillMenuItem.Enabled;}
			set {this.sendTrillMenuItem.Enabled = value;}
		}

		public bool AddToFavouritesEnabled
		{
			get {return this.addToFavouritesMenuItem.Enabled;}
			set {this.addToFavouritesMenuItem.Enabled = value;}
		}

		public bool RemoveFromFavouritesEnabled
		{
			get {return this.removeFromFavouritesMenuItem.Enabled;}
			set {this.removeFromFavouritesMenuItem.Enabled = value;}
		}

		public bool AddToBlackListEnabled
		{
			get {return this.addToBlackListMenuItem.Enabled;}
			set {this.addToBlackListMenuItem.Enabled = value;}
		}

		public bool RemoveFromBlackListEnabled
		{
			get {return this.removeFromBlackListMenuItem.Enabled;}
			set {this.removeFromBlackListMenuItem.Enabled = value;}
		}

		public bool ShowProfileEnabled
		{
			get {return this.showProfileMenuItem.Enabled;}
			set {this.showProfileMenuItem.Enabled = value;}
		}

		public bool JoinUserTableEnabled
		{
			get {return this.joinUserTableMenuItem.Enabled;}
			set {this.joinUserTableMenuItem.Enabled = value;}
		}
		
		#endregion

		#region Delegate

		/// <summary>
		/// These delegate signatures mirror the public methods one for one, so each method can pass
		/// itself to Invoke when called off the UI thread.
		/// </summary>
		private delegate void AddPlayerCallback(Guid userId, string userName, int userKey, int score, int playedMatches, float fidelityIndex, UserSex sex, string province, UserStatus status);
		private delegate void ClearPlayersCallback();
		private delegate void RemovePlayerCallback(Guid userId);
		private delegate void UpdatePlayerCallback(Guid userId, int score, int playedMatches, float fidelityIndex, UserStatus status);		
		private delegate void UpdatePlayerInfoCallback(Guid userId, int userKey, int score, int playedMatches, float fidelityIndex, UserSex sex, string province);
		private delegate void UpdatePlayerStatusCallback(Guid userId, UserStatus status);
		
		#endregion

		#region Costruttori

		public UsersListView()
		{
			InitializeComponent();
		}

		#endregion

		#region Metodi Pubblici

		/// <summary>
		/// Adds a row with only id and name known: key -1, score and matches 0, fidelity 5 (shown
		/// as the top star image), no sex icon, empty province and the Online status.
		/// </summary>
		public void AddPlayer(Guid userId, string userName) 
		{
			AddPlayer(userId, userName, -1, 0, 0, 5, UserSex.Undefined, string.Empty, UserStatus.Online);
		}

		/// <summary>
		/// When called from a worker thread the call is re-run on the UI thread through Invoke,
		/// which blocks until it finishes. A user already in the table is not duplicated; the call
		/// falls through to UpdatePlayer, which leaves name, key, sex and province unchanged.
		/// </summary>
		public void AddPlayer(Guid userId, string userName, int userKey, int score, int playedMatches, float fidelityIndex, UserSex sex, string province, UserStatus status) 
		{
			if (this.tblUsers.InvokeRequired == true) 
			{
				AddPlayerCallback d = new AddPlayerCallback(AddPlayer);
				this.Invoke(d, new object[] {userId, userName, userKey, score, playedMatches, fidelityIndex, sex, province, status});   
			} 
			else 
			{
				int index = GetIndexOf(userId);
				
				if (index == -1) 
				{					
					// The Guid goes in the row Tag, which GetIndexOf and the menu handlers read
					// back.
					XPTable.Models.Row row = new XPTable.Models.Row();
					row.Tag = userId;
					row.Alignment = XPTable.Models.RowAlignment.Center;

					XPTable.Models.Cell statusCell = new XPTable.Models.Cell();
					XPTable.Models.Cell sexCell = new XPTable.Models.Cell();

					string tooltipTextStatus = string.Empty;
					string tooltipTextFidelity = string.Empty;

					Image img = GetStatusImage(status, out tooltipTextStatus);

					statusCell.Image = img;										
					statusCell.ImageSizeMode = XPTable.Models.ImageSizeMode.Normal;
					statusCell.ToolTipText = tooltipTextStatus;
					// The user key rides on the status cell's Tag rather than a column of its own;
					// SelectedUserKey and the menu handlers convert it back with Convert.ToInt32.
					statusCell.Tag = userKey;

					XPTable.Models.Cell provinceCell = new XPTable.Models.Cell();
					provinceCell.Text = province;
					provinceCell.ToolTipText = province;

					XPTable.Models.Cell fidelityCell = new XPTable.Models.Cell();

					Image fidelityImage = GetFidelityIndexImage(fidelityIndex, out tooltipTextFidelity);

					fidelityCell.Image = fidelityImage;
					fidelityCell.ImageSizeMode = XPTable.Models.ImageSizeMode.Normal;
					fidelityCell.ToolTipText = tooltipTextFidelity;
					// Data holds the raw float and Text its two-decimal form, so the cell carries
					// both the number and the label shown next to the star image.
					fidelityCell.Data = fidelityIndex;
					fidelityCell.Text = tooltipTextFidelity;

					// Cells must be appended in CELL_ index order, since every later update
					// addresses them by those indexes.
					row.Cells.Add(statusCell);
					row.Cells.Add(new XPTable.Models.Cell(userName));										
					row.Cells.Add(fidelityCell);
					row.Cells.Add(new XPTable.Models.Cell((object)score));					
					row.Cells.Add(new XPTable.Models.Cell((object)playedMatches));					

					// For any sex other than Male or Female the cell is still added, with no image
					// and no tooltip, to keep the later cells at their indexes.
					if (sex == UserSex.Male)
					{
						sexCell.Image = Properties.Resources.Male;
						sexCell.ImageSizeMode = XPTable.Models.ImageSizeMode.Normal;
						sexCell.ToolTipText = "M";
					}
					else if (sex == UserSex.Female)
					{
						sexCell.Image = Properties.Resources.Female;
						sexCell.ImageSizeMode = XPTable.Models.ImageSizeMode.Normal;
						sexCell.ToolTipText = "F";
					}
				
					row.Cells.Add(sexCell);
					row.Cells.Add(provinceCell);

					this.tblModelUsers.Rows.Add(row);

					// After each insert the table is re-sorted ascending, on the column the user
					// last sorted by, or on the username column when none has been chosen; a
					// column previously sorted descending comes back ascending.
					int sortColumn = this.tblUsers.SortingColumn;

					if (sortColumn != -1) 
					{
					    this.tblUsers.Sort(sortColumn, SortOrder.Ascending);
					} 
					else 
					{
						this.tblUsers.Sort(CELL_USERNAME, SortOrder.Ascending);					
					}
				} 
				else 
				{						
					UpdatePlayer(userId, score, playedMatches, fidelityIndex, status);
				}
			}
		}

		/// <summary>
		/// Rewrites key, score, played matches, sex, province and fidelity of an existing row,
		/// leaving name and status alone; an unknown id does nothing and the rows are not
		/// re-sorted.
		/// </summary>
		public void UpdatePlayerInfo(Guid userId, int userKey, int score, int playedMatches, float fidelityIndex, UserSex sex, string province) 
		{
			if (this.tblUsers.InvokeRequired == true) 
			{
				UpdatePlayerInfoCallback d = new UpdatePlayerInfoCallback(UpdatePlayerInfo);
				this.Invoke(d, new object[] {userId, userKey, score, playedMatches, fidelityIndex, sex, province});
			} 
			else 
			{
				int index = GetIndexOf(userId);
			
				if (index != -1) 
				{		
					string tooltipTextSex = string.Empty;
					string tooltipTextFidelity = string.Empty;

					Image sexImage = null;
					Image fidelityImage = this.GetFidelityIndexImage(fidelityIndex, out tooltipTextFidelity);
			
					// Score and matches get Data, Text and tooltip together so the cell's stored
					// value, displayed text and hover text stay the same.
					tblModelUsers.Rows[index].Cells[CELL_IMAGE_STATUS].Tag = userKey;
					tblModelUsers.Rows[index].Cells[CELL_SCORE].Data = score;
					tblModelUsers.Rows[index].Cells[CELL_SCORE].Text = (score).ToString();
					tblModelUsers.Rows[index].Cells[CELL_SCORE].ToolTipText = (score).ToString();
					tblModelUsers.Rows[index].Cells[CELL_PLAYEDMATCHES].Data = playedMatches;
					tblModelUsers.Rows[index].Cells[CELL_PLAYEDMATCHES].Text = (playedMatches).ToString();
					tblModelUsers.Rows[index].Cells[CELL_PLAYEDMATCHES].ToolTipText = (playedMatches).ToString();


					if (sex == UserSex.Male)
					{
						sexImage = Properties.Resources.Male;
						tooltipTextSex = "M";
					}
					else if (sex == UserSex.Female)
					{
						sexImage = Properties.Resources.Female;
						tooltipTextSex = "F";
					}
				
					// With an undefined sex the image becomes null and the tooltip empty, clearing
					// any icon set earlier.
					tblModelUsers.Rows[index].Cells[CELL_SEX].Image = sexImage;
					tblModelUsers.Rows[index].Cells[CELL_SEX].ImageSizeMode = XPTable.Models.ImageSizeMode.Normal;
					tblModelUsers.Rows[index].Cells[CELL_SEX].ToolTipText = tooltipTextSex;
					
					tblModelUsers.Rows[index].Cells[CELL_PROVINCE].Text = province;
					tblModelUsers.Rows[index].Cells[CELL_PROVINCE].ToolTipText = province;

					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].Image = fidelityImage;
					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].ImageSizeMode = XPTable.Models.ImageSizeMode.Normal;
					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].ToolTipText = tooltipTextFidelity;
					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].Data = fidelityIndex; 
					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].Text = tooltipTextFidelity; 
				}
			}
		}

		/// <summary>
		/// Refreshes status, score, played matches and fidelity of an existing row; an unknown id
		/// is ignored. This is also the path AddPlayer takes for an id already present.
		/// </summary>
		public void UpdatePlayer(Guid userId, int score, int playedMatches, float fidelityIndex, UserStatus status) 
		{
			if (this.tblUsers.InvokeRequired == true) 
			{
				UpdatePlayerCallback d = new UpdatePlayerCallback(UpdatePlayer);
				this.Invoke(d, new object[] {userId, score, playedMatches, fidelityIndex, status});
			} 
			else 
			{
				int index = GetIndexOf(userId);
			
				if (index != -1) 
				{		
					string tooltipTextStatus = string.Empty;
					string tooltipTextFidelity = string.Empty;

					Image statusImage = GetStatusImage(status, out tooltipTextStatus);
					Image fidelityImage = GetFidelityIndexImage(fidelityIndex, out tooltipTextFidelity);

					tblModelUsers.Rows[index].Cells[CELL_IMAGE_STATUS].Image = statusImage;
					tblModelUsers.Rows[index].Cells[CELL_IMAGE_STATUS].ToolTipText = tooltipTextStatus;

					// Only Data is assigned here for score and matches, unlike UpdatePlayerInfo,
					// which also rewrites Text and tooltip.
					tblModelUsers.Rows[index].Cells[CELL_SCORE].Data = score;
					tblModelUsers.Rows[index].Cells[CELL_PLAYEDMATCHES].Data = playedMatches;

					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].Image = fidelityImage;
					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].ToolTipText = tooltipTextFidelity;
					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].Data = fidelityIndex;
					tblModelUsers.Rows[index].Cells[CELL_FIDELITY].Text = tooltipTextFidelity;
				}
			}
		}

		/// <summary>
		/// Changes only the status image and tooltip; an unknown id is ignored.
		/// </summary>
		public void UpdatePlayerStatus(Guid userId, UserStatus status) 
		{
			if (this.tblUsers.InvokeRequired == true) 
			{
				UpdatePlayerStatusCallback d = new UpdatePlayerStatusCallback(UpdatePlayerStatus);
				this.Invoke(d, new object[] {userId, status});
			} 
			else 
			{
				int index = GetIndexOf(userId);

				if (index != -1) 
				{			
					string tooltipTextStatus = string.Empty;

					Image statusImage = GetStatusImage(status, out tooltipTextStatus);
				
					tblModelUsers.Rows[index].Cells[CELL_IMAGE_STATUS].Image = statusImage;
					tblModelUsers.Rows[index].Cells[CELL_IMAGE_STATUS].ToolTipText = tooltipTextStatus;
				}
			}
		}
		
		/// <summary>
		/// Removes the first row whose Tag equals the id; an unknown id does nothing.
		/// </summary>
		public void RemovePlayer(Guid userId) 
		{
			if (this.tblUsers.InvokeRequired == true) 
			{
				RemovePlayerCallback d = new RemovePlayerCallback(RemovePlayer);
				this.Invoke(d, new object[] {userId});
			} 
			else 
			{
				int index = GetIndexOf(userId);

				if (index != -1) 
				{					
					tblModelUsers.Rows.RemoveAt(index);					
				}
			}
		}
		
		/// <summary>
		/// Invoke is given no argument array because ClearPlayersCallback takes none.
		/// </summary>
		public void Clear() 
		{
			if (this.tblUsers.InvokeRequired == true) 
			{
				ClearPlayersCallback d = new ClearPlayersCallback(Clear);
				this.Invoke(d);
			} 
			else 
			{
				this.tblModelUsers.Rows.Clear();
			}
		}

		#endregion

		#region Metodi Protetti

		/// <summary>
		/// Each OnXxxClick method raises its event only when at least one handler is attached,
		/// passing this control as sender; subclasses can override them to add behaviour before or
		/// instead of raising.
		/// </summary>
		protected virtual void OnSendPrivateMessageClick(UsersListEventArgs e) 
		{
			if (this.SendPrivateMessageClick != null) 
			{
				this.SendPrivateMessageClick(this, e);
			}
		}

		protected virtual void OnSendTrillClick(UsersListEventArgs e) 
		{
			if (this.SendTrillClick != null) 
			{
				this.SendTrillClick(this, e);
			}
		}
		
		protected virtual void OnAddToFavouritesClick(UsersListEventArgs e) 
		{
			if (this.AddToFavouritesClick != null) 
			{
				this.AddToFavouritesClick(this, e);
			}
		}
		
		protected virtual void OnRemoveFromFavouritesClick(UsersListEventArgs e) 
		{
			if (this.RemoveFromFavouritesClick != null) 
			{
				this.RemoveFromFavouritesClick(this, e);
			}
		}
		
		protected virtual void OnAddToBlackListClick(UsersListEventArgs e) 
		{
			if (this.AddToBlackListClick != null) 
			{
				this.AddToBlackListClick(this, e);
			}
		}
		
		protected virtual void OnRemoveFromBlackListClick(UsersListEventArgs e) 
		{
			if (this.RemoveFromBlackListClick != null) 
			{
				this.RemoveFromBlackListClick(this, e);
			}
		}
		
		protected virtual void OnShowProfileClick(UsersListEventArgs e) 
		{
			if (this.ShowProfileClick != null) 
			{
				this.ShowProfileClick(this, e);
			}
		}
		
		protected virtual void OnJoinUserTableClick(UsersListEventArgs e) 
		{
			if (this.JoinUserTableClick != null) 
			{
				this.JoinUserTableClick(this, e);
			}
		}

		/// <summary>
		/// Gives the name column whatever width the visible fixed-width columns leave, less a fixed
		/// 20. For example a 330-pixel table: 330 - (20 + 40 + 20 + 65) - 20 = 165. A result of
		/// zero or less leaves the name column's width unchanged.
		/// </summary>
		protected override void OnLayout(LayoutEventArgs e)
		{
			try
			{
				// Score and province are not subtracted because InitializeComponent creates those
				// columns hidden; showing either would need its width added here and in OnResize.
				int colUserNameWidth = this.tblUsers.Width - (	this.colUserImage.Width + 
																this.colPlayedMatches.Width +
																this.colSex.Width +																
																this.colFidelity.Width) - 20;

				if (colUserNameWidth > 0) this.colUserName.Width = colUserNameWidth;
			}
			finally
			{
				base.OnLayout (e);
			}
		}

		/// <summary>
		/// Repeats the OnLayout width calculation so the name column follows the control while it
		/// is resized; the try/finally makes sure the base handler runs even if the calculation
		/// throws.
		/// </summary>
		protected override void OnResize(EventArgs e)
		{
			try
			{
				int colUserNameWidth = this.tblUsers.Width - (	this.colUserImage.Width + 
																this.colPlayedMatches.Width +
																this.colSex.Width +																
																this.colFidelity.Width) - 20;
																
				if (colUserNameWidth > 0) this.colUserName.Width = colUserNameWidth;
			}
			finally
			{
				base.OnResize (e);
			}
		}

		#endregion
		
		#region Eventi

		/// <summary>
		/// Each menu handler below acts only when a row is selected. It builds UsersListEventArgs
		/// from the first selected row's Guid Tag, username cell text and status-cell key, then
		/// raises its own event; with no selection the click is silently ignored.
		/// </summary>
		private void OnSendPrivateMessageMenuItemClick(object sender, System.EventArgs e)
		{
			if (this.tblUsers.SelectedItems.Length > 0)
			{
				Guid destinationUserId = (Guid)this.tblUsers.SelectedItems[0].Tag;
				string txtUserName = this.tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
				int userKey = System.Convert.ToInt32(this.tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);

				UsersListEventArgs args = new UsersListEventArgs(destinationUserId, txtUserName, userKey);
				this.OnSendPrivateMessageClick(args);
			}	
		}

		private void OnSendTrillMenuItemClick(object sender, System.EventArgs e)
		{
			if (this.tblUsers.SelectedItems.Length > 0)
			{
				Guid destinationUserId = (Guid)this.tblUsers.SelectedItems[0].Tag;
				string txtUserName = this.tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
				int userKey = System.Convert.ToInt32(this.tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);

				UsersListEventArgs args = new UsersListEventArgs(destinationUserId, txtUserName, userKey);
				this.OnSendTrillClick(args);
			}	
		}

		private void OnAddToFavouritesMenuItemClick(object sender, System.EventArgs e)
		{
			if (this.tblUsers.SelectedItems.Length > 0)
			{
				Guid destinationUserId = (Guid)this.tblUsers.SelectedItems[0].Tag;
				string txtUserName = this.tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
				int userKey = System.Convert.ToInt32(this.tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);

				UsersListEventArgs args = new UsersListEventArgs(destinationUserId, txtUserName, userKey);
				this.OnAddToFavouritesClick(args);
			}	
		}

		private void OnRemoveFromFavouritesMenuItemClick(object sender, System.EventArgs e)
		{
			if (this.tblUsers.SelectedItems.Length > 0)
			{
				Guid destinationUserId = (Guid)this.tblUsers.SelectedItems[0].Tag;
				string txtUserName = this.tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
				int userKey = System.Convert.ToInt32(this.tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);

				UsersListEventArgs args = new UsersListEventArgs(destinationUserId, txtUserName, userKey);
				this.OnRemoveFromFavouritesClick(args);
			}	
		}

		private void OnAddToBlackListMenuItemClick(object sender, System.EventArgs e)
		{
			if (this.tblUsers.SelectedItems.Length > 0)
			{
				Guid destinationUserId = (Guid)this.tblUsers.SelectedItems[0].Tag;
				string txtUserName = this.tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
				int userKey = System.Convert.ToInt32(this.tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);

				UsersListEventArgs args = new UsersListEventArgs(destinationUserId, txtUserName, userKey);
				this.OnAddToBlackListClick(args);
			}			
		}

		private void OnRemoveFromBlackListMenuItemClick(object sender, System.EventArgs e)
		{
			if (this.tblUsers.SelectedItems.Length > 0)
			{
				Guid destinationUserId = (Guid)this.tblUsers.SelectedItems[0].Tag;
				string txtUserName = this.tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
				int userKey = System.Convert.ToInt32(this.tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);

				UsersListEventArgs args = new UsersListEventArgs(destinationUserId, txtUserName, userKey);
				this.OnRemoveFromBlackListClick(args);
			}	
		}

		private void OnShowProfileMenuItemClick(object sender, System.EventArgs e)
		{
			if (this.tblUsers.SelectedItems.Length > 0)
			{
				Guid destinationUserId = (Guid)this.tblUsers.SelectedItems[0].Tag;
				string txtUserName = this.tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
				int userKey = System.Convert.ToInt32(this.tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);

				UsersListEventArgs args = new UsersListEventArgs(destinationUserId, txtUserName, userKey);
				this.OnShowProfileClick(args);
			}	
		}

		/// <summary>
		/// Same pattern as the other menu handlers, raising JoinUserTableClick for the first
		/// selected row.
		/// </summary>
		private void OnJoinUserTableMenuItemClick(object sender, System.EventArgs e)
		{
			if (this.tblUsers.SelectedItems.Length > 0)
			{
				Guid destinationUserId = (Guid)this.tblUsers.SelectedItems[0].Tag;
				string txtUserName = this.tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
				int userKey = System.Convert.ToInt32(this.tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);

				UsersListEventArgs args = new UsersListEventArgs(destinationUserId, txtUserName, userKey);
				this.OnJoinUserTableClick(args);
			}	
		}

		#endregion
		
		#region Metodi Privati

		/// <summary>
		/// Linear search over the model rows, comparing each row's Guid Tag with userId; returns
		/// the index of the first match or -1. The cost grows with the row count and runs on every
		/// add, update and remove.
		/// </summary>
		private int GetIndexOf(Guid userId) 
		{
			int index = -1;
			
			lock (syncRoot)
			{
				for (int i = 0; i < this.tblModelUsers.Rows.Count; i++)
				{
					XPTable.Models.Row row = this.tblModelUsers.Rows[i];					
					Guid userIdTable = (Guid)row.Tag;
				
					if (userIdTable == userId ) 
					{
						index = i;		
						break;		
					}
				}
			}

			return index;
		}

		/// <summary>
		/// The personal statuses, from Busy on, share the Online image; their tooltip is their caption in the
		/// main window's Stato personale menu.
		/// </summary>
		private Image GetStatusImage(UserStatus status, out string tooltipText)
		{
			Image returnImage = null;
			tooltipText = string.Empty;
			
			switch (status)
			{
				case UserStatus.Online:
				{
					returnImage = Properties.Resources.Online;
					tooltipText = "Libero";
					break;
				}
				case UserStatus.Offline:
				{
					returnImage = Properties.Resources.Offline;
					tooltipText = "Non in linea";
					break;
				}
				case UserStatus.IsPlaying:
				{
					returnImage = Properties.Resources.Playing;
					tooltipText = "Sta giocando";
					break;
				}
				case UserStatus.IsObserving:
				{
					returnImage = Properties.Resources.Observing;
					tooltipText = "Sta osservando una partita";
					break;
				}
				case UserStatus.Busy:
				case UserStatus.BeRightBack:
				case UserStatus.Away:
				case UserStatus.OnPhone:
				case UserStatus.OnLunch:
				{
					returnImage = Properties.Resources.Online;
					// The index comes from subtracting UserStatus.Busy, so it is right only while
					// Busy, BeRightBack, Away, OnPhone and OnLunch stay consecutive and in the
					// array's order: Away gives 2. A status matched by no case returns a null
					// image and an empty tooltip.
					tooltipText = PersonalStatusCaptions[status - UserStatus.Busy];
					break;
				}
			}
			
			return returnImage;
		}

		/// <summary>
		/// Picks a star image in half-point steps, each bucket including its upper bound: 2.3 and
		/// 2.5 both give Star25, while 2.51 gives Star30. Zero or negative gives Star00 and
		/// anything above 4.5 gives Star50. NaN fails every comparison and returns null. The
		/// tooltip is always the value formatted with two decimals in the current culture, such as
		/// 2.30.
		/// </summary>
		private Image GetFidelityIndexImage(float fidelityIndex, out string tooltipText)
		{
			Image img = null;

			tooltipText = string.Empty;
			// The string.Empty assignment above is overwritten here, so the tooltip never stays
			// empty.
			tooltipText = string.Format("{0:F}", fidelityIndex);

			if (fidelityIndex <= 0)
			{
				img = Properties.Resources.Star00;
			}
			else if (fidelityIndex > 0F && fidelityIndex <= 0.5F)
			{
				img = Properties.Resources.Star05;
			}
			else if (fidelityIndex > 0.5F && fidelityIndex <= 1.0F)
			{
				img = Properties.Resources.Star10;
			}
			else if (fidelityIndex > 1.0F && fidelityIndex <= 1.5F)
			{
				img = Properties.Resources.Star15;
			}
			else if (fidelityIndex > 1.5F && fidelityIndex <= 2.0F)
			{
				img = Properties.Resources.Star20;
			}
			else if (fidelityIndex > 2.0F && fidelityIndex <= 2.5F)
			{
				img = Properties.Resources.Star25;
			}
			else if (fidelityIndex > 2.5F && fidelityIndex <= 3.0F)
			{
				img = Properties.Resources.Star30;
			}
			else if (fidelityIndex > 3.0F && fidelityIndex <= 3.5F)
			{
				img = Properties.Resources.Star35;
			}
			else if (fidelityIndex > 3.5F && fidelityIndex <= 4.0F)
			{
				img = Properties.Resources.Star40;
			}
			else if (fidelityIndex > 4.0F && fidelityIndex <= 4.5F)
			{
				img = Properties.Resources.Star45;
			}
			else if (fidelityIndex > 4.5F)
			{
				img = Properties.Resources.Star50;
			}
			
			return img;
		}

		#endregion
    }
}
