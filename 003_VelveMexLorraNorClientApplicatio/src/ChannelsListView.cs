/*
 * Shows a room list in an XPTable grid with one column, keying each row by the channel Guid kept
 * in its Tag. AddChannel, RemoveChannel and Clear re-enter themselves on the control's thread
 * through Invoke when called from another thread. AddChannel and RemoveChannel then find rows with
 * GetIndexOf's linear scan. A table double-click and the context-menu item both go through
 * EnterSelectedChannel, which reads the first selected row through the Selected properties and
 * raises EnterChannelClick. OnLayout stretches the name column across the control.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	public delegate void ChannelsListEventHandler(object sender, ChannelsListEventArgs e);

	/// <summary>
	/// Carries the chosen room's id, taken from the row Tag, and its displayed name, taken from the
	/// name cell.
	/// </summary>
	public class ChannelsListEventArgs : EventArgs
	{
		private Guid channelId;
		private string channelName;

		public ChannelsListEventArgs(Guid channelId, string channelName)
		{
			this.channelId = channelId;
			this.channelName = channelName;
		}

		public Guid ChannelId { get { return this.channelId; } }

		public string ChannelName { get { return this.channelName; } }
	}

	/// <summary>
	/// Lists the rooms, one row per channel id with its name. A double-click on a
	/// room, or the context-menu item, raises EnterChannelClick for the selected room.
	/// </summary>
	public class ChannelsListView : UserControl
	{
		// Cells Indexes
		private static int CELL_NAME = 0;

		public event ChannelsListEventHandler EnterChannelClick;

		/// <summary>
		/// Every row of the table model must have a Guid in its Tag, because GetIndexOf and
		/// SelectedChannelId cast it without a check.
		/// </summary>
		private XPTable.Models.Table tblChannels;
		private XPTable.Models.ColumnModel colModelChannels;
		private XPTable.Models.TableModel tblModelChannels;
		private XPTable.Models.TextColumn colChannelName;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ContextMenuStrip ctxMenuChannels;
		private System.Windows.Forms.ToolStripMenuItem enterChannelMenuItem;

		#region Codice generato da designer

		/// <summary>
		/// Disposing the container also disposes the context menu it was created with.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.ctxMenuChannels = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.enterChannelMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tblChannels = new XPTable.Models.Table();
			this.colModelChannels = new XPTable.Models.ColumnModel();
			this.colChannelName = new XPTable.Models.TextColumn();
			this.tblModelChannels = new XPTable.Models.TableModel();
			this.ctxMenuChannels.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.tblChannels)).BeginInit();
			this.SuspendLayout();
			// 
			// ctxMenuChannels
			// 
			this.ctxMenuChannels.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
				this.enterChannelMenuItem});
			this.ctxMenuChannels.Name = "ctxMenuChannels";
			this.ctxMenuChannels.Size = new System.Drawing.Size(180, 26);
			// 
			// enterChannelMenuItem
			// 
			this.enterChannelMenuItem.Name = "enterChannelMenuItem";
			this.enterChannelMenuItem.Size = new System.Drawing.Size(179, 22);
			this.enterChannelMenuItem.Text = "Entra nella stanza";
			this.enterChannelMenuItem.Click += new System.EventHandler(this.OnEnterChannelMenuItemClick);
			// 
			// tblChannels
			// 
			this.tblChannels.AlternatingRowColor = System.Drawing.Color.FromArgb(255, 240, 234);
			this.tblChannels.ColumnModel = this.colModelChannels;
			this.tblChannels.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tblChannels.EnableToolTips = true;
			this.tblChannels.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tblChannels.FullRowSelect = true;
			this.tblChannels.HeaderFont = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tblChannels.Location = new System.Drawing.Point(0, 0);
			this.tblChannels.Name = "tblChannels";
			this.tblChannels.NoItemsText = "Non ci sono stanze da visualizzare.";
			this.tblChannels.Size = new System.Drawing.Size(296, 133);
			this.tblChannels.SortedColumnBackColor = System.Drawing.Color.Transparent;
			this.tblChannels.TabIndex = 1;
			this.tblChannels.TableModel = this.tblModelChannels;
			this.tblChannels.DoubleClick += new System.EventHandler(this.OnTableDoubleClick);
			// 
			// colModelChannels
			// 
			this.colModelChannels.Columns.AddRange(new XPTable.Models.Column[] {
				this.colChannelName});
			// 
			// colChannelName
			// 
			this.colChannelName.Editable = false;
			this.colChannelName.Text = "Stanza";
			this.colChannelName.ToolTipText = "Stanza";
			this.colChannelName.Width = 200;
			// 
			// tblModelChannels
			// 
			this.tblModelChannels.RowHeight = 20;
			// 
			// ChannelsListView
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.BurlyWood;
			this.ContextMenuStrip = this.ctxMenuChannels;
			this.Controls.Add(this.tblChannels);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.Margin = new System.Windows.Forms.Padding(0);
			this.Name = "ChannelsListView";
			this.Size = new System.Drawing.Size(296, 133);
			this.ctxMenuChannels.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.tblChannels)).EndInit();
			this.ResumeLayout(false);
		}

		#endregion

		#region Proprietà

		/// <summary>
		/// Returns Guid.Empty when nothing is selected.
		/// </summary>
		public Guid SelectedChannelId
		{
			get
			{
				XPTable.Models.Row[] rows = this.tblModelChannels.Selections.SelectedItems;
				// With several rows selected, only the first one counts.
				return rows.Length > 0 ? (Guid)rows[0].Tag : Guid.Empty;
			}
		}

		/// <summary>
		/// Returns null when nothing is selected.
		/// </summary>
		public string SelectedChannelName
		{
			get
			{
				XPTable.Models.Row[] rows = this.tblModelChannels.Selections.SelectedItems;
				return rows.Length > 0 ? rows[0].Cells[CELL_NAME].Text : null;
			}
		}

		#endregion

		#region Delegate

		/// <summary>
		/// These signatures must match AddChannel, RemoveChannel and Clear, which pass themselves
		/// to Invoke.
		/// </summary>
		private delegate void AddChannelCallback(Guid channelId, string channelName);
		private delegate void RemoveChannelCallback(Guid channelId);
		private delegate void ClearChannelsCallback();

		#endregion

		#region Costruttori

		public ChannelsListView()
		{
			InitializeComponent();
		}

		#endregion

		#region Metodi Pubblici

		/// <summary>
		/// Adds the room, or renames it when the id is already listed.
		/// </summary>
		public void AddChannel(Guid channelId, string channelName)
		{
			if (this.tblChannels.InvokeRequired == true)
			{
				AddChannelCallback d = new AddChannelCallback(AddChannel);
				// Invoke blocks the caller until the UI thread has run the call; there
				// InvokeRequired is false and the else branch does the work.
				this.Invoke(d, new object[] {channelId, channelName});
			}
			else
			{
				// Because an id already listed is only renamed, each id appears at most once.
				int index = GetIndexOf(channelId);

				if (index == -1)
				{
					XPTable.Models.Row row = new XPTable.Models.Row();
					row.Tag = channelId;
					row.Alignment = XPTable.Models.RowAlignment.Center;
					XPTable.Models.Cell cellName = new XPTable.Models.Cell(channelName);
					cellName.ToolTipText = channelName;
					row.Cells.Add(cellName);
					this.tblModelChannels.Rows.Add(row);

					int sortColumn = this.tblChannels.SortingColumn;
					// Re-sorts ascending after each insertion, keeping the column the user sorted
					// by; with none (-1) it sorts by the name column 0.
					this.tblChannels.Sort(sortColumn != -1 ? sortColumn : CELL_NAME, SortOrder.Ascending);
				}
				else
				{
					// Renaming changes only the text and tooltip; the table is sorted again only
					// when a row is inserted.
					this.tblModelChannels.Rows[index].Cells[CELL_NAME].Text = channelName;
					this.tblModelChannels.Rows[index].Cells[CELL_NAME].ToolTipText = channelName;
				}
			}
		}

		/// <summary>
		/// An unknown id does nothing.
		/// </summary>
		public void RemoveChannel(Guid channelId)
		{
			if (this.tblChannels.InvokeRequired == true)
			{
				RemoveChannelCallback d = new RemoveChannelCallback(RemoveChannel);
				this.Invoke(d, new object[] {channelId});
			}
			else
			{
				int index = GetIndexOf(channelId);

				if (index != -1)
				{
					this.tblModelChannels.Rows.RemoveAt(index);
				}
			}
		}

		public void Clear()
		{
			if (this.tblChannels.InvokeRequired == true)
			{
				ClearChannelsCallback d = new ClearChannelsCallback(Clear);
				this.Invoke(d);
			}
			else
			{
				this.tblModelChannels.Rows.Clear();
			}
		}

		#endregion

		#region Metodi Protetti

		protected virtual void OnEnterChannelClick(ChannelsListEventArgs e)
		{
			// Handlers run on the UI thread, since only table and menu events lead here.
			if (this.EnterChannelClick != null)
			{
				this.EnterChannelClick(this, e);
			}
		}

		protected override void OnLayout(LayoutEventArgs e)
		{
			// The room name takes the whole width.
			int colChannelNameWidth = this.ClientSize.Width - 20;
			// The width is set only when positive. For example, a client width of 296 gives a
			// column of 276, while a control narrower than 21 pixels keeps the last width.
			if (colChannelNameWidth > 0) this.colChannelName.Width = colChannelNameWidth;
			base.OnLayout(e);
		}

		#endregion

		#region Eventi

		private void OnTableDoubleClick(object sender, EventArgs e)
		{
			this.EnterSelectedChannel();
		}

		private void OnEnterChannelMenuItemClick(object sender, EventArgs e)
		{
			this.EnterSelectedChannel();
		}

		#endregion

		#region Metodi Privati

		/// <summary>
		/// Raises no event when nothing is selected.
		/// </summary>
		private void EnterSelectedChannel()
		{
			// A double-click or menu click with no selected row raises nothing.
			if (this.tblModelChannels.Selections.SelectedItems.Length > 0)
			{
				this.OnEnterChannelClick(new ChannelsListEventArgs(this.SelectedChannelId, this.SelectedChannelName));
			}
		}

		/// <summary>
		/// Returns the row position or -1, which callers use to mean the id is not listed; each
		/// call costs one pass over all rows.
		/// </summary>
		private int GetIndexOf(Guid channelId)
		{
			for (int i = 0; i < this.tblModelChannels.Rows.Count; i++)
			{
				if ((Guid)this.tblModelChannels.Rows[i].Tag == channelId)
				{
					return i;
				}
			}
			return -1;
		}

		#endregion
	}
}
