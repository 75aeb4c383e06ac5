/*
 * Drives ChatPanel the way a user would, without public hooks: Ui hosts the control in a shown
 * Form, reads private fields and calls protected handlers through reflection, and pumps messages
 * so Forms timers fire. Sending is checked by pressing Enter through OnKeyPress and reading what
 * MessageSent delivers. Received messages are checked in the HTML that SaveConversation writes
 * through Themes/chat.xsl. That HTML shows markup stripping, links, emoticon images and the
 * registry switch that turns emoticons off. The last test clicks a button in the emoticon picker.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace VelveMex.LorraNor.ClientApplication.Controls.Tests
{
	internal static class Ui
	{
		/// <summary>
		/// GetField on the runtime type with these flags finds only fields that type declares; a
		/// private field of a base class is not found, and GetValue then fails on null.
		/// </summary>
		public static T Field<T>(object o, string name)
		{
			return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
		}

		public static void Call(object o, string method, params object[] args)
		{
			Type t = o.GetType();
			MethodInfo m = null;
			// Walks up from the runtime type with DeclaredOnly, so a protected handler declared on
			// a base class, such as Control.OnKeyPress, is reached. If no type declares it, t
			// becomes null and the loop throws.
			for (; m == null; t = t.BaseType) m = t.GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.DeclaredOnly);
			m.Invoke(o, args);
		}

		/// <summary>
		/// Showing the form and running DoEvents creates the window handles that Invoke,
		/// InvokeRequired and timers need.
		/// </summary>
		public static Form Host(Control c)
		{
			Form f = new Form();
			c.Dock = DockStyle.Fill;
			f.Controls.Add(c);
			f.Show();
			Application.DoEvents();
			return f;
		}

		public static void Pump(int ms)
		{
			DateTime end = DateTime.Now.AddMilliseconds(ms);
			// Sleeping 10 between DoEvents calls lets timer messages arrive without spinning.
			while (DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
		}
	}

	public class ChatPanelTests
	{
		[Fact]
		public void SendMarksEmoticonsAndLinksAndAntiFloodHoldsTheNextSend()
		{
			ChatPanel chat = new ChatPanel();
			using (Form f = Ui.Host(chat))
			{
				chat.AntiFloodEnabled = true;
				chat.AntiFloodTiming = 300;
				string sent = null;
				int count = 0;
				// count tells whether a second Enter was swallowed, while sent holds the last
				// message.
				chat.MessageSent += delegate(object s, ChatPanelEventArgs e) { sent = e.Message; count++; };
				RichTextBox box = Ui.Field<RichTextBox>(chat, "rtxtMessage");

				box.Text = "ciao :) a<b vedi www.example.org";
				// '\r' is the key char of Enter, and a send also empties the box.
				Ui.Call(box, "OnKeyPress", new KeyPressEventArgs('\r'));
				// The escaping: "<" becomes "&lt;", ":)" becomes an emo element, and the address
				// becomes a link element.
				Assert.Equal("ciao <emo id=\":)\" /> a&lt;b vedi <link url=\"www.example.org\" />", sent);
				Assert.Equal("", box.Text);

				box.Text = "ancora";
				Ui.Call(box, "OnKeyPress", new KeyPressEventArgs('\r'));
				// The immediate second Enter is held by antiflood, so nothing is sent and the send
				// button stays disabled.
				Assert.Equal(1, count);
				Assert.False(Ui.Field<Button>(chat, "btnSendMessage").Enabled);

				// Pump(700) waits longer than the AntiFloodTiming of 300, so the next Enter sends
				// the held "ancora".
				Ui.Pump(700);
				Ui.Call(box, "OnKeyPress", new KeyPressEventArgs('\r'));
				Assert.Equal(2, count);
				Assert.Equal("ancora", sent);
			}
		}

		[Fact]
		public void ASentSignBeforeACodeOrAQuotedAddressReachesTheOtherChat()
		{
			// other is never hosted, so AppendUserMessage and SaveConversation are used without a
			// shown window.
			ChatPanel chat = new ChatPanel(), other = new ChatPanel();
			string file = Path.GetTempFileName();
			using (Form f = Ui.Host(chat))
			{
				try
				{
					string sent = null;
					chat.MessageSent += delegate(object s, ChatPanelEventArgs e) { sent = e.Message; };
					RichTextBox box = Ui.Field<RichTextBox>(chat, "rtxtMessage");
					box.Text = "io <) tu &) vedi \"www.example.org/:p\" ok";
					Ui.Call(box, "OnKeyPress", new KeyPressEventArgs('\r'));
					other.AppendUserMessage("bob", sent);
					other.SaveConversation(file);
					string html = File.ReadAllText(file);
					// "<)" and "&)" come back as escaped text, and ":p" inside the quoted address
					// stays part of the link and does not become an emoticon.
					Assert.Contains("io &lt;) tu &amp;) vedi \"<a target=\"_blank\" href=\"http://www.example.org/:p\">www.example.org/:p</a>\" ok", html);
				}
				finally
				{
					File.Delete(file);
				}
			}
		}

		[Fact]
		public void MessagesGoThroughTheStylesheetIntoTheSavedConversation()
		{
			// The stylesheet must sit beside the test binaries; without it, this assert fails
			// first.
			Assert.True(File.Exists(Path.Combine(Application.StartupPath, "Themes", "chat.xsl")));
			ChatPanel chat = new ChatPanel();
			string file = Path.GetTempFileName();
			try
			{
				chat.AppendUserMessage("bob", "ciao <emo id=\":)\" /> <link url=\"www.example.org\" />");
				chat.AppendSystemMessage("alice entra :D");
				chat.SaveConversation(file);
				string html = File.ReadAllText(file);
				Assert.Contains("bob", html);
				// ":)" renders as image 2.png and ":D" as 3.png.
				Assert.Contains("src=\"http://www.cardgame.example/images/emoticons/2.png\"", html);
				Assert.Contains("href=\"http://www.example.org\"", html);
				Assert.Contains("alice entra", html);
				Assert.Contains("emoticons/3.png", html);
				// The bottom anchor must follow the last message.
				Assert.True(html.LastIndexOf("id=\"bottom\"") > html.LastIndexOf("alice entra"));

				// With a title and true, the saved file has the title and the system message but
				// not the user message.
				chat.SaveConversation(file, "Partita del giorno", true);
				html = File.ReadAllText(file);
				Assert.Contains("Partita del giorno", html);
				Assert.DoesNotContain("bob", html);
				Assert.Contains("alice entra", html);

				chat.Clear();
				chat.SaveConversation(file);
				Assert.DoesNotContain("alice", File.ReadAllText(file));
			}
			finally
			{
				File.Delete(file);
			}
		}

		[Fact]
		public void ReceivedMarkupOtherThanEmoAndLinkIsStripped()
		{
			ChatPanel chat = new ChatPanel();
			string file = Path.GetTempFileName();
			try
			{
				// Tags, a script, comments and extra attributes are all dropped; the text and the
				// emo element survive, and the emo element loses its onclick.
				chat.AppendUserMessage("eve", "<b>forte</b><script>alert(1)</script><emo id=\":)\" onclick=\"x()\" /><img src=\"y\" /><!-- c -->fine");
				chat.SaveConversation(file);
				string html = File.ReadAllText(file);
				Assert.Contains("forte", html);
				Assert.DoesNotContain("<b>", html);
				Assert.DoesNotContain("<script", html);
				Assert.DoesNotContain("onclick", html);
				Assert.DoesNotContain("src=\"y\"", html);
				Assert.Contains("emoticons/2.png", html);
			}
			finally
			{
				File.Delete(file);
			}
		}

		[Fact]
		public void WithEmoticonsOffTheCodeStaysTextAndALinkStillShows()
		{
			const string key = "Software\\LorraNor.it\\LorraNor\\General\\Emoticons";
			object saved = Registry.CurrentUser.GetValue(key);
			ChatPanel chat = new ChatPanel();
			string file = Path.GetTempFileName();
			try
			{
				// The finally block restores the prior value, or deletes it when there was none,
				// so other tests see the user's setting.
				Registry.CurrentUser.SetValue(key, false);
				chat.AppendUserMessage("bob", "ciao <emo id=\":)\" /> vedi <link url=\"www.example.org\" /> ok");
				chat.SaveConversation(file);
				string html = File.ReadAllText(file);
				Assert.Contains("ciao :) vedi", html);
				Assert.Contains("href=\"http://www.example.org\"", html);
				Assert.DoesNotContain(".png", html);
			}
			finally
			{
				if (saved == null) Registry.CurrentUser.DeleteValue(key, false); else Registry.CurrentUser.SetValue(key, saved);
				File.Delete(file);
			}
		}

		[Fact]
		public void TheEmoticonPickerInsertsTheTypedCode()
		{
			ChatPanel chat = new ChatPanel();
			using (Form f = Ui.Host(chat))
			{
				ToolStripDropDownButton button = Ui.Field<ToolStripDropDownButton>(chat, "toolStripEmoticons");
				ToolStripEmoticonsPanel picker = (ToolStripEmoticonsPanel)button.DropDown.Items[0];
				Control.ControlCollection buttons = picker.Control.Controls;
				// The picker shows one button for each distinct code of the conversion table, 60
				// in all.
				Assert.Equal(60, buttons.Count);
				// The second button inserts the first text listed for its code, "<:o)", into the
				// message box.
				Ui.Call(buttons[1], "OnClick", EventArgs.Empty);
				Assert.Equal("<:o)", Ui.Field<RichTextBox>(chat, "rtxtMessage").Text);
			}
		}
	}
}
