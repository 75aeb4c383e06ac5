using System;
using System.Drawing;
using System.Windows.Forms;

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	/// <summary>
	/// The seats of a table, in the order of their columns in TablesListView.
	/// </summary>
	public enum TablePosition
	{
		North,
		East,
		South,
		West
	}

	public delegate void TablesListEventHandler(object sender, TablesListEventArgs e);

	public class TablesListEventArgs : EventArgs
	{
		private Guid tableId;
		private string tableName;

		public TablesListEventArgs(Guid tableId, string tableName)
		{
			this.tableId = tableId;
			this.tableName = tableName;
		}

		public Guid TableId { get { return this.tableId; } }

		public string TableName { get { return this.tableName; } }
	}

	/// <summary>
	/// Lists a room's tables, one row per table id, with who sits North, East, South and West. The
	/// context menu is the host's: a right click selects the row under the mouse first.
	/// </summary>
	public class TablesListView : UserControl
	{
		// Cells Indexes: the seats follow, in TablePosition order
		private static int CELL_NAME = 0;
		private static int CELL_FIRST_SEAT = 1;

		public event TablesListEventHandler SelectedTableChanged;
		public event TablesListEventHandler TableDoubleClick;

		private XPTable.Models.Table tblTables;
		private XPTable.Models.ColumnModel colModelTables;
		private XPTable.Models.TableModel tblModelTables;
		private XPTable.Models.TextColumn colTableName;
		private XPTable.Models.TextColumn colNorth;
		private XPTable.Models.TextColumn colEast;
		private XPTable.Models.TextColumn colSouth;
		private XPTable.Models.TextColumn colWest;

		#region Codice generato da designer

		private void InitializeComponent()
		{
			this.tblTables = new XPTable.Models.Table();
			this.colModelTables = new XPTable.Models.ColumnModel();
			this.colTableName = new XPTable.Models.TextColumn();
			this.colNorth = new XPTable.Models.TextColumn();
			this.colEast = new XPTable.Models.TextColumn();
			this.colSouth = new XPTable.Models.TextColumn();
			this.colWest = new XPTable.Models.TextColumn();
			this.tblModelTables = new XPTable.Models.TableModel();
			((System.ComponentModel.ISupportInitialize)(this.tblTables)).BeginInit();
			this.SuspendLayout();
			// 
			// tblTables
			// 
			this.tblTables.AlternatingRowColor = System.Drawing.Color.FromArgb(255, 240, 234);
			this.tblTables.ColumnModel = this.colModelTables;
			this.tblTables.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tblTables.EnableToolTips = true;
			this.tblTables.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tblTables.FullRowSelect = true;
			this.tblTables.HeaderFont = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tblTables.Location = new System.Drawing.Point(0, 0);
			this.tblTables.Name = "tblTables";
			this.tblTables.NoItemsText = "Non ci sono partite nella stanza.";
			this.tblTables.Size = new System.Drawing.Size(566, 423);
			this.tblTables.SortedColumnBackColor = System.Drawing.Color.Transparent;
			this.tblTables.TabIndex = 1;
			this.tblTables.TableModel = this.tblModelTables;
			this.tblTables.SelectionChanged += new System.EventHandler(this.OnTableSelectionChanged);
			this.tblTables.DoubleClick += new System.EventHandler(this.OnTableDoubleClick);
			// 
			// colModelTables
			// 
			this.colModelTables.Columns.AddRange(new XPTable.Models.Column[] {
				this.colTableName,
				this.colNorth,
				this.colEast,
				this.colSouth,
				this.colWest});
			this.colTableName.Editable = false;
			this.colTableName.Text = "Tavolo";
			this.colTableName.Width = 110;
			this.colNorth.Editable = false;
			this.colNorth.Text = "Nord";
			this.colNorth.Width = 100;
			this.colEast.Editable = false;
			this.colEast.Text = "Est";
			this.colEast.Width = 100;
			this.colSouth.Editable = false;
			this.colSouth.Text = "Sud";
			this.colSouth.Width = 100;
			this.colWest.Editable = false;
			this.colWest.Text = "Ovest";
			this.colWest.Width = 100;
			// 
			// tblModelTables
			// 
			this.tblModelTables.RowHeight = 20;
			// 
			// TablesListView
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.tblTables);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.Margin = new System.Windows.Forms.Padding(0);
			this.Name = "TablesListView";
			this.Size = new System.Drawing.Size(566, 423);
			((System.ComponentModel.ISupportInitialize)(this.tblTables)).EndInit();
			this.ResumeLayout(false);
		}

		#endregion

		#region Proprietà

		/// <summary>
		/// Returns Guid.Empty when nothing is selected.
		/// </summary>
		public Guid SelectedTableId
		{
			get
			{
				XPTable.Models.Row[] rows = this.tblModelTables.Selections.SelectedItems;
				return rows.Length > 0 ? (Guid)rows[0].Tag : Guid.Empty;
			}
		}

		/// <summary>
		/// Returns null when nothing is selected.
		/// </summary>
		public string SelectedTableName
		{
			get
			{
				XPTable.Models.Row[] rows = this.tblModelTables.Selections.SelectedItems;
				return rows.Length > 0 ? rows[0].Cells[CELL_NAME].Text : null;
			}
		}

		#endregion

		#region Delegate

		private delegate void AddTableCallback(Guid tableId, string tableName, string north, string east, string south, string west);
		private delegate void SetPlayerCallback(Guid tableId, TablePosition position, string userName);
		private delegate void RemoveTableCallback(Guid tableId);
		private delegate void ClearTablesCallback();

		#endregion

		#region Costruttori

		public TablesListView()
		{
			InitializeComponent();
		}

		#endregion

		#region Metodi Pubblici

		/// <summary>
		/// Adds the table, or renames it and seats the given players when the id is already listed.
		/// A null or empty player is a free seat.
		/// </summary>
		public void AddTable(Guid tableId, string tableName, string north, string east, string south, string west)
		{
			if (this.tblTables.InvokeRequired == true)
			{
				AddTableCallback d = new AddTableCallback(AddTable);
				this.Invoke(d, new object[] {tableId, tableName, north, east, south, west});
			}
			else
			{
				string[] players = new string[] {north, east, south, west};
				int index = GetIndexOf(tableId);

				if (index == -1)
				{
					XPTable.Models.Row row = new XPTable.Models.Row();
					row.Tag = tableId;
					row.Alignment = XPTable.Models.RowAlignment.Center;
					row.Cells.Add(new XPTable.Models.Cell(tableName));
					for (int i = 0; i < players.Length; i++)
					{
						row.Cells.Add(new XPTable.Models.Cell());
					}
					this.tblModelTables.Rows.Add(row);
					index = this.tblModelTables.Rows.Count - 1;
				}

				XPTable.Models.Row tableRow = this.tblModelTables.Rows[index];
				tableRow.Cells[CELL_NAME].Text = tableName;
				for (int i = 0; i < players.Length; i++)
				{
					SetSeat(tableRow.Cells[CELL_FIRST_SEAT + i], players[i]);
				}

				int sortColumn = this.tblTables.SortingColumn;
				this.tblTables.Sort(sortColumn != -1 ? sortColumn : CELL_NAME, SortOrder.Ascending);
			}
		}

		/// <summary>
		/// Seats a player (a null or empty name frees the seat). An unknown id does nothing.
		/// </summary>
		public void SetPlayer(Guid tableId, TablePosition position, string userName)
		{
			if (this.tblTables.InvokeRequired == true)
			{
				SetPlayerCallback d = new SetPlayerCallback(SetPlayer);
				this.Invoke(d, new object[] {tableId, position, userName});
			}
			else
			{
				int index = GetIndexOf(tableId);

				if (index != -1)
				{
					SetSeat(this.tblModelTables.Rows[index].Cells[CELL_FIRST_SEAT + (int)position], userName);
				}
			}
		}

		/// <summary>
		/// Returns who sits there: an empty string for a free seat, null for an unknown table.
		/// </summary>
		public string GetPlayer(Guid tableId, TablePosition position)
		{
			int index = GetIndexOf(tableId);
			return index == -1 ? null : this.tblModelTables.Rows[index].Cells[CELL_FIRST_SEAT + (int)position].Text;
		}

		/// <summary>
		/// An unknown id does nothing.
		/// </summary>
		public void RemoveTable(Guid tableId)
		{
			if (this.tblTables.InvokeRequired == true)
			{
				RemoveTableCallback d = new RemoveTableCallback(RemoveTable);
				this.Invoke(d, new object[] {tableId});
			}
			else
			{
				int index = GetIndexOf(tableId);

				if (index != -1)
				{
					this.tblModelTables.Rows.RemoveAt(index);
				}
			}
		}

		public void Clear()
		{
			if (this.tblTables.InvokeRequired == true)
			{
				ClearTablesCallback d = new ClearTablesCallback(Clear);
				this.Invoke(d);
			}
			else
			{
				this.tblModelTables.Rows.Clear();
			}
		}

		#endregion

		#region Metodi Protetti

		protected virtual void OnSelectedTableChanged(TablesListEventArgs e)
		{
			if (this.SelectedTableChanged != null)
			{
				this.SelectedTableChanged(this, e);
			}
		}

		protected virtual void OnTableDoubleClick(TablesListEventArgs e)
		{
			if (this.TableDoubleClick != null)
			{
				this.TableDoubleClick(this, e);
			}
		}

		#endregion

		#region Eventi

		private void OnTableSelectionChanged(object sender, EventArgs e)
		{
			this.OnSelectedTableChanged(new TablesListEventArgs(this.SelectedTableId, this.SelectedTableName));
		}

		/// <summary>
		/// Raises no event when nothing is selected.
		/// </summary>
		private void OnTableDoubleClick(object sender, EventArgs e)
		{
			if (this.tblModelTables.Selections.SelectedItems.Length > 0)
			{
				this.OnTableDoubleClick(new TablesListEventArgs(this.SelectedTableId, this.SelectedTableName));
			}
		}

		#endregion

		#region Metodi Privati

		private static void SetSeat(XPTable.Models.Cell cell, string userName)
		{
			cell.Text = userName ?? string.Empty;
			cell.ToolTipText = string.IsNullOrEmpty(userName) ? "Posto libero" : userName;
		}

		private int GetIndexOf(Guid tableId)
		{
			for (int i = 0; i < this.tblModelTables.Rows.Count; i++)
			{
				if ((Guid)this.tblModelTables.Rows[i].Tag == tableId)
				{
					return i;
				}
			}
			return -1;
		}

		#endregion
	}
}
