/*
 * Shows a room's tables in an XPTable grid: column 0 holds the table name and columns 1 to 4 the
 * players at North, East, South and West, with each row keyed by the table Guid in its Tag.
 * AddTable both creates and updates rows and re-sorts the table after every call. AddTable and
 * Clear re-enter themselves on the control's thread through Invoke when called from another
 * thread.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	/// <summary>
	/// Lists a room's tables, one row per table id, with who sits North, East, South and West. The
	/// context menu is the host's: a right click selects the row under the mouse first.
	/// </summary>
	public class TablesListView : UserControl
	{
		// Cells Indexes: the seats follow, North, East, South, West
		private static int CELL_NAME = 0;
		/// <summary>
		/// A seat's cell is CELL_FIRST_SEAT plus its place in North, East, South, West order; for
		/// example, West is 1 + 3 = 4.
		/// </summary>
		private static int CELL_FIRST_SEAT = 1;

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

		#endregion

		#region Delegate

		private delegate void AddTableCallback(Guid tableId, string tableName, string north, string east, string south, string west);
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
				// Invoke blocks until the UI thread has run the same call, which then takes the
				// else branch.
				this.Invoke(d, new object[] {tableId, tableName, north, east, south, west});
			}
			else
			{
				// This order must match the column order in colModelTables, or players land under
				// the wrong heading.
				string[] players = new string[] {north, east, south, west};
				int index = GetIndexOf(tableId);

				if (index == -1)
				{
					XPTable.Models.Row row = new XPTable.Models.Row();
					row.Tag = tableId;
					row.Alignment = XPTable.Models.RowAlignment.Center;
					row.Cells.Add(new XPTable.Models.Cell(tableName));
					// A new row gets empty seat cells, so the code below fills the name and seats
					// the same way for new and existing rows.
					for (int i = 0; i < players.Length; i++)
					{
						row.Cells.Add(new XPTable.Models.Cell());
					}
					this.tblModelTables.Rows.Add(row);
					// The row has just been appended, so it is the last one until the sort below.
					index = this.tblModelTables.Rows.Count - 1;
				}

				XPTable.Models.Row tableRow = this.tblModelTables.Rows[index];
				tableRow.Cells[CELL_NAME].Text = tableName;
				for (int i = 0; i < players.Length; i++)
				{
					SetSeat(tableRow.Cells[CELL_FIRST_SEAT + i], players[i]);
				}

				int sortColumn = this.tblTables.SortingColumn;
				// Sorts ascending after both inserts and updates, keeping the user's column; with
				// none (-1) it sorts by the table name.
				this.tblTables.Sort(sortColumn != -1 ? sortColumn : CELL_NAME, SortOrder.Ascending);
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

		#region Metodi Privati

		private static void SetSeat(XPTable.Models.Cell cell, string userName)
		{
			// A null player shows as empty text; a null or empty one gets the free-seat tooltip.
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
			// -1 tells AddTable that the id is not yet listed.
			return -1;
		}

		#endregion
	}
}
