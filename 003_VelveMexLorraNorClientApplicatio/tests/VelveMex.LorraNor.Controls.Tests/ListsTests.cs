/*
 * Tests for UsersListView, ChannelsListView and TablesListView that drive each control through its
 * public methods and then read its private XPTable model by reflection to check rows, cells,
 * tooltips and images. Clicks are simulated by passing mouse events to the table's protected
 * handlers through Ui.Call, with the pixel row worked out by ClickRow, so the selection and the
 * events raised come from the controls' own handlers.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using XPTable.Models;
using Xunit;

namespace VelveMex.LorraNor.ClientApplication.Controls.Tests
{
	public class ListsTests
	{
		// Clicks the table's row at the given index (rows are 20 pixels high under the header).
		private static void ClickRow(Control list, string table, int row, int clicks)
		{
			Table t = Ui.Field<Table>(list, table);
			// The y lands inside the wanted row: header font height plus 6, then 20 pixels per
			// earlier row, plus 5 to step past the row's top edge. For example, a header font 13
			// pixels high and row 1 give 13 + 6 + 20 + 5 = 44.
			int y = t.HeaderFont.Height + 6 + row * 20 + 5;
			Ui.Call(t, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, clicks, 30, y, 0));
			// For two clicks the double-click handler is also called after the mouse-down; the
			// channel test relies on this to enter a room.
			if (clicks == 2) Ui.Call(t, "OnDoubleClick", EventArgs.Empty);
		}

		private static Row RowOf(UsersListView users, Guid id)
		{
			// A row is matched by its Tag, which holds the user id; null is returned when no row
			// has it, which is how removal is checked.
			foreach (Row r in Ui.Field<TableModel>(users, "tblModelUsers").Rows)
				if ((Guid)r.Tag == id) return r;
			return null;
		}

		[Fact]
		public void UsersAreAddedUpdatedRemovedAndSortedByName()
		{
			UsersListView users = new UsersListView();
			Guid zoe = Guid.NewGuid(), ada = Guid.NewGuid();
			users.AddPlayer(zoe, "zoe", 7, 10, 3, 2f, UserSex.Female, "RM", UserStatus.IsPlaying);
			users.AddPlayer(ada, "ada");
			TableModel model = Ui.Field<TableModel>(users, "tblModelUsers");
			// ada was added after zoe but is row 0, so rows are kept sorted by name.
			Assert.Equal(new[] { "ada", "zoe" }, new[] { model.Rows[0].Cells[1].Text, model.Rows[1].Cells[1].Text });
			Assert.Equal("Sta giocando", RowOf(users, zoe).Cells[0].ToolTipText);
			Assert.Equal("F", RowOf(users, zoe).Cells[5].ToolTipText);

			users.UpdatePlayerStatus(zoe, UserStatus.IsObserving);
			Assert.Equal("Sta osservando una partita", RowOf(users, zoe).Cells[0].ToolTipText);
			users.UpdatePlayerInfo(zoe, 9, 20, 4, 1f, UserSex.Male, "MI");
			Assert.Equal(9, RowOf(users, zoe).Cells[0].Tag);
			Assert.Equal("M", RowOf(users, zoe).Cells[5].ToolTipText);
			Assert.Equal("MI", RowOf(users, zoe).Cells[6].Text);
			// Adding an id that is already listed updates its row: the count stays 2 and the
			// status becomes Busy.
			users.AddPlayer(zoe, "zoe", 7, 0, 0, 2f, UserSex.Female, "RM", UserStatus.Busy);
			Assert.Equal(2, model.Rows.Count);
			Assert.Equal("Occupato", RowOf(users, zoe).Cells[0].ToolTipText);
			Assert.NotNull(RowOf(users, zoe).Cells[0].Image);
			users.UpdatePlayerStatus(zoe, UserStatus.OnLunch);
			Assert.Equal("A pranzo", RowOf(users, zoe).Cells[0].ToolTipText);

			users.RemovePlayer(ada);
			Assert.Null(RowOf(users, ada));
			users.Clear();
			Assert.Empty(model.Rows);
		}

		[Fact]
		public void FidelityPicksTheStarOfItsHalfPointStep()
		{
			// The star placeholders are blank, 8 + 4 * k pixels wide for StarNN with NN = 5 * k.
			UsersListView users = new UsersListView();
			float[] values = { -1f, 0f, 0.5f, 0.51f, 1f, 2.3f, 4.5f, 4.51f, 9f };
			// Each fidelity maps to a star index in half-point steps, rounded up and clamped to
			// 0..10. For example, 0.5 gives 1, 0.51 gives 2, and 2.3 gives 5, so the image is 8 +
			// 4 * 5 = 28 pixels wide.
			int[] stars = { 0, 0, 1, 2, 2, 5, 9, 10, 10 };
			for (int i = 0; i < values.Length; i++)
			{
				Guid id = Guid.NewGuid();
				users.AddPlayer(id, "u" + i, i, 0, 0, values[i], UserSex.Undefined, "", UserStatus.Online);
				Assert.Equal(8 + 4 * stars[i], RowOf(users, id).Cells[2].Image.Width);
			}
		}

		[Fact]
		public void EachContextMenuItemRaisesItsEventWithTheSelectedUser()
		{
			UsersListView users = new UsersListView();
			using (Form f = Ui.Host(users))
			{
				Guid id = Guid.NewGuid();
				users.AddPlayer(id, "bob", 42, 0, 0, 1f, UserSex.Male, "TO", UserStatus.Online);
				users.AddPlayer(Guid.NewGuid(), "carl");
				string raised = "";
				UsersListEventHandler h = delegate(object s, UsersListEventArgs e)
				{
					Assert.Equal(id, e.UserId);
					Assert.Equal("bob", e.UserName);
					Assert.Equal(42, e.UserKey);
					raised += "x";
				};
				users.SendPrivateMessageClick += h; users.SendTrillClick += h;
				users.AddToFavouritesClick += h; users.RemoveFromFavouritesClick += h;
				users.AddToBlackListClick += h; users.RemoveFromBlackListClick += h;
				users.ShowProfileClick += h; users.JoinUserTableClick += h;
				ToolStripItemCollection items = users.ContextMenuStrip.Items;

				foreach (ToolStripItem item in items) item.PerformClick();
				// With no row selected, every menu item raises nothing and SelectedUserKey is -1.
				Assert.Equal("", raised);
				Assert.Equal(-1, users.SelectedUserKey);

				ClickRow(users, "tblUsers", 0, 1);
				Assert.Equal(id, users.SelectedUserId);
				Assert.Equal(42, users.SelectedUserKey);
				foreach (ToolStripItem item in items) item.PerformClick();
				// Eight handlers, one for each menu item, each append one x.
				Assert.Equal("xxxxxxxx", raised);
			}
		}

		[Fact]
		public void ChannelsListShowsTheRoomsAndReportsTheOneEntered()
		{
			ChannelsListView channels = new ChannelsListView();
			using (Form f = Ui.Host(channels))
			{
				Guid lobby = Guid.NewGuid(), beta = Guid.NewGuid();
				channels.AddChannel(beta, "Gamma");
				channels.AddChannel(lobby, "Alfa");
				// Reusing beta's id renames that row instead of adding one: the count stays 2, and
				// Beta sorts after Alfa into index 1.
				channels.AddChannel(beta, "Beta");
				TableModel model = Ui.Field<TableModel>(channels, "tblModelChannels");
				Assert.Equal(2, model.Rows.Count);
				Assert.Equal("Beta", model.Rows[1].Cells[0].Text);
				ChannelsListEventArgs entered = null;
				channels.EnterChannelClick += delegate(object s, ChannelsListEventArgs e) { entered = e; };

				ClickRow(channels, "tblChannels", 1, 2);
				Assert.Equal(beta, entered.ChannelId);
				Assert.Equal("Beta", entered.ChannelName);
				entered = null;
				channels.ContextMenuStrip.Items[0].PerformClick();
				Assert.Equal(beta, entered.ChannelId);

				channels.RemoveChannel(beta);
				// Removing the selected channel resets the selection to Guid.Empty.
				Assert.Equal(Guid.Empty, channels.SelectedChannelId);
				channels.Clear();
				Assert.Empty(model.Rows);
			}
		}

		[Fact]
		public void TablesListShowsTheSeatsAndReportsTheSelectedTable()
		{
			TablesListView tables = new TablesListView();
			using (Form f = Ui.Host(tables))
			{
				Guid t1 = Guid.NewGuid(), t2 = Guid.NewGuid();
				tables.AddTable(t2, "Tavolo 2", "ada", null, "", "bob");
				tables.AddTable(t1, "Tavolo 1", null, null, null, null);
				tables.AddTable(t1, "Tavolo 1", null, "carl", null, null);
				Row first = Ui.Field<TableModel>(tables, "tblModelTables").Rows[0];
				// Adding t1 again replaces its seats. Null and empty seats both show as empty text
				// with the "Posto libero" tooltip.
				Assert.Equal(new[] { "Tavolo 1", "", "carl", "", "" }, new[] { first.Cells[0].Text, first.Cells[1].Text, first.Cells[2].Text, first.Cells[3].Text, first.Cells[4].Text });
				Assert.Equal("Posto libero", first.Cells[1].ToolTipText);

				ClickRow(tables, "tblTables", 1, 1);
				Assert.Equal(t2, tables.SelectedTableId);
				tables.Clear();
				Assert.Equal(Guid.Empty, tables.SelectedTableId);
			}
		}
	}
}
