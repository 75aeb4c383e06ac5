/*
 * Tests of the main window without a connection and of the parts it is built from. They cover the
 * menus, tabs and starting state, the View toggles, the options dialogs feeding ChatPanel's
 * settings, and the emoticon switch in the registry. AutoEnable, StatusMessage and CardsOnTable
 * are tested on their own, outside any window.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using VelveMex.GameManagement.Types;
using VelveMex.LorraNor.ClientApplication;
using VelveMex.LorraNor.ClientApplication.Controls;
using VelveMex.LorraNor.ClientApplication.Extenders;
using Xunit;

namespace VelveMex.LorraNor.Tests
{
	public class MainWindowTests
	{
		const string EmoticonsKey = "Software\\LorraNor.it\\LorraNor\\General\\Emoticons";

		static void WithWindow(Action<LorraNorMainWnd> body)
		{
			Ui.Run(() =>
			{
				// The using block disposes the window even when the body throws, in which case
				// Close is skipped.
				using (LorraNorMainWnd w = new LorraNorMainWnd())
				{
					w.Show();
					Application.DoEvents();
					body(w);
					w.Close();
				}
			});
		}

		static ToolStripMenuItem Item(LorraNorMainWnd w, string name)
		{
			return Ui.Field<ToolStripMenuItem>(w, name);
		}

		static object ChatPanelSetting(string name)
		{
			// Reads a non-public static field of ChatPanel by reflection; fontName, fontSize and
			// fontColor hold what the Options command set.
			return typeof(ChatPanel).GetField(name, BindingFlags.Static | BindingFlags.NonPublic).GetValue(null);
		}

		[Fact]
		public void OpensDisconnectedWithMenusToolbarAndTabs()
		{
			WithWindow(w =>
			{
				MenuStrip menu = Ui.Field<MenuStrip>(w, "menuStripMain");
				Assert.Equal(new[] { "&File", "&Visualizza", "&Contatti", "&Azioni", "&Strumenti", "&?" },
					menu.Items.Cast<ToolStripItem>().Select(i => i.Text));
				Assert.True(Ui.Field<ToolStrip>(w, "toolStripMain").Visible);
				Assert.Equal(new[] { "Online", "Nella stanza", "Preferiti", "Lista nera" },
					Ui.Field<TabControl>(w, "tabUsers").TabPages.Cast<TabPage>().Select(p => p.Text));
				Assert.Equal(3, Ui.Field<TabControl>(w, "tabMainPanel").TabPages.Count);
				Assert.Equal("Disconnesso.", Ui.Field<ToolStripStatusLabel>(w, "mainStatusLabel").Text);
				Assert.True(Item(w, "mnuFileConnect").Enabled);
				Assert.False(Item(w, "mnuFileDisconnect").Enabled);
				Assert.False(Item(w, "creaUnaPartitaDueGiocatoriToolStripMenuItem").Enabled);
				Assert.True(Item(w, "opzioniToolStripMenuItem").Enabled);
			});
		}

		[Fact]
		public void ViewItemsToggleTheBarsAndShowTheContactTabs()
		{
			WithWindow(w =>
			{
				ToolStripMenuItem toolbarItem = Item(w, "barreDegliStrumentiToolStripMenuItem");
				ToolStripMenuItem statusItem = Item(w, "barraDiStatoToolStripMenuItem");
				toolbarItem.PerformClick();
				Assert.False(Ui.Field<ToolStrip>(w, "toolStripMain").Visible);
				Assert.False(toolbarItem.Checked);
				toolbarItem.PerformClick();
				Assert.True(Ui.Field<ToolStrip>(w, "toolStripMain").Visible);
				Assert.True(toolbarItem.Checked);
				statusItem.PerformClick();
				Assert.False(Ui.Field<StatusStrip>(w, "statusStrip").Visible);
				Assert.False(statusItem.Checked);
				statusItem.PerformClick();
				Assert.True(Ui.Field<StatusStrip>(w, "statusStrip").Visible);

				// The window is marked connected before the contact items are clicked.
				Ui.Field<AutoEnable>(w, "autoEnableManager").Connected = true;
				TabControl tabs = Ui.Field<TabControl>(w, "tabUsers");
				Item(w, "utentiPreferitiToolStripMenuItem").PerformClick();
				Assert.Same(Ui.Field<TabPage>(w, "tabFavoriteUsers"), tabs.SelectedTab);
				Item(w, "listaNeraToolStripMenuItem").PerformClick();
				Assert.Same(Ui.Field<TabPage>(w, "tabBlackListUsers"), tabs.SelectedTab);
			});
		}

		[Fact]
		public void OptionsSetTheChatFontAndColour()
		{
			WithWindow(w =>
			{
				Ui.Field<FontDialog>(w, "fontDialog1").Font = new Font(FontFamily.GenericSerif, 14f);
				// Red 0x80 with zero green and blue should come out as '#800000'.
				Ui.Field<ColorDialog>(w, "colorDialog1").Color = Color.FromArgb(0x80, 0, 0);
				Ui.AcceptDialogs(() => Item(w, "opzioniToolStripMenuItem").PerformClick());
				Assert.Equal(FontFamily.GenericSerif.Name, ChatPanelSetting("fontName"));
				Assert.Equal(14f, ChatPanelSetting("fontSize"));
				Assert.Equal("#800000", ChatPanelSetting("fontColor"));
			});
		}

		[Fact]
		public void EmoticonButtonFlipsTheSwitchChatPanelReads()
		{
			object saved = Registry.CurrentUser.GetValue(EmoticonsKey);
			string file = Path.GetTempFileName();
			try
			{
				// The value is forced on first so the first click turns emoticons off; the user's
				// own value is restored afterwards.
				Registry.CurrentUser.SetValue(EmoticonsKey, true);
				WithWindow(w =>
				{
					ToolStripButton button = Ui.Field<ToolStripButton>(w, "EmoticonStripButton");
					// The two button images are told apart by their top-left pixel.
					Color enabled = ((Bitmap)button.Image).GetPixel(0, 0);
					button.PerformClick();
					Assert.False(Convert.ToBoolean(Registry.CurrentUser.GetValue(EmoticonsKey)));
					Assert.NotEqual(enabled, ((Bitmap)button.Image).GetPixel(0, 0));
					// The chat now shows the emoticon's code as text.
					ChatPanel chat = Ui.Field<ChatPanel>(w, "chatPanelMain");
					chat.AppendUserMessage("anna", "ciao <emo id=\":)\" />");
					chat.SaveConversation(file);
					Assert.Contains("ciao :)", File.ReadAllText(file));
					button.PerformClick();
					Assert.True(Convert.ToBoolean(Registry.CurrentUser.GetValue(EmoticonsKey)));
					Assert.Equal(enabled, ((Bitmap)button.Image).GetPixel(0, 0));
				});
			}
			finally
			{
				File.Delete(file);
				if (saved == null) Registry.CurrentUser.DeleteValue(EmoticonsKey, false);
				else Registry.CurrentUser.SetValue(EmoticonsKey, saved);
			}
		}

		/// <summary>
		/// Exposes the protected mouse handlers so hovering can be simulated without a mouse.
		/// </summary>
		class HoverItem : ToolStripMenuItem
		{
			public void Enter() { this.OnMouseEnter(EventArgs.Empty); }
			public void Leave() { this.OnMouseLeave(EventArgs.Empty); }
		}

		[Fact]
		public void AutoEnableEnablesEachKindOnlyInItsState()
		{
			AutoEnable manager = new AutoEnable();
			ToolStripButton connected = new ToolStripButton(), notConnected = new ToolStripButton();
			ToolStripButton notInTable = new ToolStripButton(), alwaysDisabled = new ToolStripButton();
			Panel panel = new Panel();
			manager.SetAutoEnable(connected, EnableType.OnlyWhenConnected);
			manager.SetAutoEnable(notConnected, EnableType.OnlyWhenNotConnected);
			manager.SetAutoEnable(notInTable, EnableType.OnlyWhenUserNotInTable);
			manager.SetAutoEnable(alwaysDisabled, EnableType.AlwaysDisabled);
			manager.SetAutoEnable(panel, EnableType.OnlyWhenConnected);
			// Each result array follows this order: connected, notConnected, notInTable, panel,
			// alwaysDisabled.
			Func<bool[]> state = () => new[] { connected.Enabled, notConnected.Enabled, notInTable.Enabled, panel.Enabled, alwaysDisabled.Enabled };
			manager.Connected = false;
			Assert.Equal(new[] { false, true, false, false, true }, state());
			manager.Connected = true;
			Assert.Equal(new[] { true, false, true, true, true }, state());
			manager.UserInTable = true;
			// Going to a table turns off only the not-in-table button.
			Assert.Equal(new[] { true, false, false, true, true }, state());
		}

		[Fact]
		public void StatusMessageShowsTheHoveredItemsMessage()
		{
			ToolStripStatusLabel label = new ToolStripStatusLabel("Disconnesso.");
			StatusMessage extender = new StatusMessage();
			extender.StatusBar = label;
			// item has a message, while silent has null and leaves the label alone.
			HoverItem item = new HoverItem(), silent = new HoverItem();
			extender.SetStatusMessage(item, "Apre il pannello.");
			extender.SetStatusMessage(silent, null);
			item.Enter();
			Assert.Equal("Apre il pannello.", label.Text);
			item.Leave();
			Assert.Equal("Disconnesso.", label.Text);
			silent.Enter();
			Assert.Equal("Disconnesso.", label.Text);
			// If the label changes while an item is hovered, leaving keeps the newer text instead
			// of restoring the old one.
			item.Enter();
			label.Text = "Connesso.";
			item.Leave();
			Assert.Equal("Connesso.", label.Text);
		}

		[Fact]
		public void CardsOnTableKeepsItsColumnsAndChecksTheRange()
		{
			CardsOnTable table = new CardsOnTable();
			table.AddColumn();
			table.AddColumn();
			Card ace = new Card(CardSuit.Cuori, 1), seven = new Card(CardSuit.Picche, 7);
			table.AddCard(ace, 1);
			// The seven is put at index 0, ahead of the ace added before it.
			table.AddCard(seven, 1, 0);
			Assert.Same(seven, table[1][0]);
			Assert.Same(ace, table[1][1]);
			Assert.Empty(table[0]);
			// Removing column 0 shifts the old column 1 down to index 0.
			table.RemoveColumn(0);
			Assert.Equal(1, table.Columns);
			Assert.Same(seven, table[0][0]);
			// Any index outside 0 to Columns - 1 throws ArgumentOutOfRangeException.
			Assert.Throws<ArgumentOutOfRangeException>(() => table[1]);
			Assert.Throws<ArgumentOutOfRangeException>(() => table[-1]);
			table.Clear();
			Assert.Equal(0, table.Columns);
		}
	}
}
