/*
 * Shows a chat as HTML in a WebBrowser, built from an in-memory XML log of messages, and turns
 * typed text into the markup that is sent to the host through MessageSent. The send path trims the
 * input, limits emoticons with AntiFloodText, escapes it and turns URLs and emoticons into link
 * and emo elements with ParseForEmoticons, then raises MessageSent. Incoming messages go in
 * through AppendUserMessage or AppendSystemMessage, are added to the same XmlDocument, and
 * UpdateChatPanel runs the whole document through the chat.xsl stylesheet again and replaces the
 * browser page. OnDocumentCompleted then either scrolls to the bottom or puts back the saved
 * scroll offset. A one-shot timer, used only while AntiFloodEnabled is set, blocks sending until
 * its interval has passed.
 */
#region Using Directives

using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using System.Xml.Xsl;
using System.Xml.XPath;
using System.ComponentModel;
using System.Text.RegularExpressions;
using log4net;
using Microsoft.Win32;

#endregion

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	/// <summary>
	/// Pannello riservato ai messaggi
	/// </summary>
	public class ChatPanel : UserControl
	{
		#region Private Fields

		private const int MAX_MESSAGES = 5000;

		private ILog logger;

		/// <summary>
		/// Holds every appended message as a child of rootNode; it is the only source for both
		/// rendering and saving, so clearing it empties the view on the next render.
		/// </summary>
		private XmlDocument document;
		private XslCompiledTransform transformer;
		private XmlElement rootNode;
		/// <summary>
		/// These three are static, so one setting applies to every ChatPanel, and the change shows
		/// at the next UpdateChatPanel render.
		/// </summary>
		private static string fontName = "Tahoma";
		private static string fontColor = "#000000";
		private static float fontSize = 11.25f;
		/// <summary>
		/// Local file URL of the emoticon images, passed to the stylesheet on screen; saved
		/// conversations use a web folder instead.
		/// </summary>
		private string emoticonsFolder;

		/// <summary>
		/// Scroll offset saved just before a re-render while auto-scroll is off, and put back in
		/// OnDocumentCompleted.
		/// </summary>
		private int currentScrollPosition;
		private bool autoScrollEnabled;

		/// <summary>
		/// One-shot timer: OnSendMessage starts it and OnAntiFloodTimer stops it on the first tick.
		/// </summary>
		private Timer antiFloodTimer;
		private bool antiFloodEnabled;
		private int antiFloodTiming;
		/// <summary>
		/// False only between an anti-flood send and the next timer tick; it gates the button, the
		/// Enter key and OnSendMessage.
		/// </summary>
		private bool canSendMessage;

		private IContainer components;
		private TableLayoutPanel tableLayoutPanel1;
		private TableLayoutPanel tableLayoutPanel2;
		private Button btnSendMessage;
		private ToolStrip toolStrip1;
		private ToolStripDropDownButton toolStripEmoticons;
		private WebBrowser webChat;
		private RichTextBox rtxtMessage;
		private ToolStripButton toolStripSave;
		private ToolStripButton toolStripAutoScroll;
		private ToolStripButton toolStripClear;

		/// <summary>
		/// Alternation of every typed form in column 0 of the table, used only to count and locate
		/// emoticons in AntiFloodText.
		/// </summary>
		private Regex reEmoticons;
		private string regexEmoticonString = "";
		private bool emoticonsEnabled = true;

		/// <summary>
		/// Column 0 is the text as typed (or as escaped, for the &amp; and &lt; rows), column 1 the
		/// id written into the emo element. Rows are applied in order by ParseForEmoticons, and any
		/// emo element already produced is not matched again.
		/// </summary>
		internal static string[,] EmoticonsConversionTable = new string[97, 2] {
				{"(dog)", "(dog)"},
				{"(&amp;)", "(dog)"}, // <-- & in HTML diventa &amp; ed è un caso speciale
				{"<:o)", "(prt)"},
				{"&lt;:o)", "(prt)"}, // <-- < in HTML diventa &lt;
				{":)", ":)"},
				{":-)", ":)"},
				{":D", ":D"},
				{":d", ":D"},
				{":-D", ":D"},
				{":-d", ":D"},
				{";-)", ";-)"},
				{";)", ";-)"},
				{":-O", ":-O"},
				{":O", ":-O"},
				{":o", ":-O"},
				{":-o", ":-O"},
				{":P", ":P"},
				{":-P", ":P"},
				{":-p", ":P"},
				{":p", ":P"},
				{"(H)", "(H)"},
				{"(h)", "(H)"},
				{":@", ":@"},
				{":-@", ":@"},
				{":S", ":S"},
				{":s", ":S"},
				{":-S", ":S"},
				{":-s", ":S"},
				{":$", ":$"},
				{":-$", ":$"},
				{":(", ":("},
				{":-(", ":("},
				{":'(", ":'("},
				{":|", ":|"},
				{":-|", ":|"},
				{"(A)", "(A)"},
				{"(a)", "(A)"},
				{"(6)", "(6)"},
				{"8-|", "8-|"},
				{":-#", ":-#"},
				{":#", ":-#"},
				{":-*", ":-*"},
				{":^)", ":^)"},
				{"|-)", "|-)"},
				{"(Y)", "(Y)"},
				{"(y)", "(Y)"},
				{"(B)", "(B)"},
				{"(b)", "(B)"},
				{"({)", "({)"},
				{"(8)", "(8)"},
				{"(*)", "(*)"},
				{"(O)", "(O)"},
				{"(o)", "(O)"},
				{"(sn)", "(sn)"},
				{"(pi)", "(pi)"},
				{"(au)", "(au)"},
				{"(um)", "(um)"},
				{"(co)", "(co)"},
				{"(st)", "(st)"},
				{"(mo)", "(mo)"},
				{"(ap)", "(ap)"},
				{"(ip)", "(ip)"},
				{"(li)", "(li)"},
				{"8o|", "8o|"},
				{"^o)", "^o)"},
				{"+o(", "+o("},
				{"*-)", "*-)"},
				{"8-)", "8-)"},
				{"(C)", "(C)"},
				{"(c)", "(C)"},
				{"(N)", "(N)"},
				{"(n)", "(N)"},
				{"(D)", "(D)"},
				{"(d)", "(D)"},
				{"(Z)", "(Z)"},
				{"(z)", "(Z)"},
				{"(})", "(})"},
				{"(^)", "(^)"},
				{"(U)", "(U)"},
				{"(u)", "(U)"},
				{"(G)", "(G)"},
				{"(g)", "(G)"}, 
				{"(W)", "(W)"},
				{"(w)", "(W)"},
				{"(~)", "(~)"},
				{"(I)", "(I)"},
				{"(i)", "(I)"},
				{"(S)", "(S)"},
				{"(E)", "(E)"},
				{"(K)", "(K)"},
				{"(k)", "(K)"},
				{"(F)", "(F)"},
				{"(f)", "(F)"},
				{"(L)", "(L)"},
				{"(l)", "(L)"},
				{"(#)", "(#)"},
				{"(@)", "(@)"},
		};

		/// <summary>
		/// Empty page shown until the first render and again after Clear.
		/// </summary>
		private static string BaseHtmlDocument = @"
        <html>
          <head>
            <title>chat</title>
            <meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" /> 
            <style type=""text/css"">
              body
              {
              margin: 5px;
              padding: 0px;
              font: normal 11.25pt ""Tahoma"", Verdana, Arial, Helvetica, sans-serif;
              line-height: 1.8em;
              border: solid 1px #333333;
              }
              p
              {
              margin: 0px;
              }
            </style>
          </head>
          <body></body>
        </html>";

		#endregion

		#region Static Properties

		/// <summary>
		/// Write-only; there is no getter, and the value is only read by UpdateChatPanel as a
		/// stylesheet parameter.
		/// </summary>
		public static string ChatFontName
		{
			set
			{
				fontName = value;
			}
		}

		public static string ChatFontColor
		{
			set
			{
				fontColor = value;
			}
		}

		public static float ChatFontSize
		{
			set
			{
				fontSize = value;
			}
		}

		#endregion

		#region Public Properties

		public bool AntiFloodEnabled
		{
			get
			{
				return this.antiFloodEnabled;
			}

			set
			{
				this.antiFloodEnabled = value;
			}
		}

		public int AntiFloodTiming
		{
			get
			{
				return this.antiFloodTiming;
			}

			// Changes the interval of the running timer too; a Forms Timer throws
			// ArgumentOutOfRangeException for values below 1.
			set
			{
				this.antiFloodTiming = value;
				this.antiFloodTimer.Interval = value;
			}
		}
		#endregion

		#region Constructors

		/// <summary>
		/// InitializeComponent has to run before the handlers are wired and the drop-down is
		/// filled, because it creates those controls. The emoticon regex is built here once, and
		/// AntiFloodText depends on it.
		/// </summary>
		public ChatPanel()
		{
			try
			{
				// Logger
				this.logger = LogManager.GetLogger(GetType());
				// Inizializzazione dei componenti
				this.InitializeComponent();
				// Inizializzazione degli eventi
				this.btnSendMessage.Click += new EventHandler(this.OnSendMessage);
				this.rtxtMessage.KeyPress += new KeyPressEventHandler(this.OnKeyPress);
				this.rtxtMessage.TextChanged += new EventHandler(this.OnTextChanged);
				this.btnSendMessage.Enabled = false;
				// Setto il documento di base
				this.webChat.DocumentText = BaseHtmlDocument;
				// Fires after every DocumentText assignment, so it also handles every re-render
				// done by UpdateChatPanel.
				this.webChat.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(OnDocumentCompleted);
				// Imposto lo scorrimento automatico
				this.autoScrollEnabled = true;
				this.currentScrollPosition = 0;
				// Inizializzazione dei componenti per la trasformazione Xml
				this.transformer = new XslCompiledTransform();
				this.document = new XmlDocument();
				this.document.LoadXml("<?xml version=\"1.0\" encoding=\"UTF-8\"?><chat></chat>");
				this.rootNode = this.document.DocumentElement;
				string fileName = Application.StartupPath.Replace(@"\", "//");
				this.emoticonsFolder = "file://" + fileName + "//" + "Emoticons//";
				// Carico il foglio di stile
				string stylesheetFilename = Application.StartupPath + @"/Themes/chat.xsl";
				// When chat.xsl is missing the error is only logged, and the transformer is left
				// with no stylesheet.
				if (File.Exists(stylesheetFilename))
				{
					this.transformer.Load(stylesheetFilename);
				}
				else
				{
					this.logger.ErrorFormat("Unable to load stylesheet {0}", stylesheetFilename);
				}
				// The emoticon picker is the only item in the drop-down and is sized to fill it;
				// its selection goes to OnEmoticonSelected.
				ToolStripEmoticonsPanel tsep = new ToolStripEmoticonsPanel();
				tsep.EmoticonSelected += new EmoticonSelectedEventHandler(this.OnEmoticonSelected);
				this.toolStripEmoticons.DropDown.SuspendLayout();
				this.toolStripEmoticons.DropDown.Padding = Padding.Empty;
				tsep.Width = this.toolStripEmoticons.DropDown.Width;
				tsep.Height = this.toolStripEmoticons.DropDown.Height;
				this.toolStripEmoticons.DropDown.Items.Add(tsep);
				this.toolStripEmoticons.DropDown.ResumeLayout();
				// Inizializzo i componenti per l'anti-flood
				this.canSendMessage = true;
				this.antiFloodEnabled = false;
				this.antiFloodTiming = 1000;
				// Created disabled; only an anti-flood send in OnSendMessage starts it.
				this.antiFloodTimer = new Timer();
				this.antiFloodTimer.Interval = this.antiFloodTiming;
				this.antiFloodTimer.Tick += new EventHandler(this.OnAntiFloodTimer);
				this.antiFloodTimer.Enabled = false;
				// Inizializzo i componenti di supporto alla gestione delle emoticons
				this.regexEmoticonString = this.CreateRegexEmoticonString();
				this.reEmoticons = new Regex(this.regexEmoticonString);
				string emoticonsKeyName = "Software\\LorraNor.it\\LorraNor\\General\\Emoticons";
				// Value read from the current-user registry with a default of true;
				// EmoticonsEnabled reads it again on each incoming user message.
				this.emoticonsEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(emoticonsKeyName, true));
			}
			catch (Exception ex)
			{
				this.logger.Error(ex);
				throw ex;
			}
		}
		#endregion

		#region Public Methods


		/// <summary>
		/// Escapes and marks up the plain text itself through ParseForEmoticons, stamps it with the
		/// local time as HH:mm:ss, and re-renders. Errors are logged and swallowed.
		/// </summary>
		[STAThread]
		public void AppendSystemMessage(string message)
		{
			try
			{
				XmlElement systemMessageNode = this.document.CreateElement("systemmessage");
				XmlAttribute timestampAttribute = this.document.CreateAttribute("timestamp");
				timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");
				systemMessageNode.InnerXml = this.ParseForEmoticons(message);
				systemMessageNode.Attributes.Append(timestampAttribute);
				this.rootNode.AppendChild(systemMessageNode);
				this.UpdateChatPanel();
			}
			catch (Exception ex)
			{
				this.logger.Error(ex);
			}
		}

		/// <summary>
		/// Expects a message already in markup form, such as the text raised by MessageSent, so it
		/// is loaded as InnerXml and not escaped again. Malformed XML throws, and the exception is
		/// logged without adding anything.
		/// </summary>
		[STAThread]
		public void AppendUserMessage(string senderUsername, string message)
		{
			try
			{
				if (!this.EmoticonsEnabled())
				{
					// With emoticons switched off, each exact `<emo id="x" />` produced by
					// ParseForEmoticons becomes its id text, so ":)" is shown as plain text.
					message = Regex.Replace(message, "<emo id=\"([^\"]*)\" />", "$1");
				}
				XmlElement chatMessageNode = this.document.CreateElement("chatmessage");
				XmlAttribute timestampAttribute = this.document.CreateAttribute("timestamp");
				timestampAttribute.Value = DateTime.Now.ToString("HH:mm:ss");
				XmlAttribute senderUsernameAttribute = this.document.CreateAttribute("user");
				senderUsernameAttribute.Value = senderUsername;
				chatMessageNode.Attributes.Append(senderUsernameAttribute);
				chatMessageNode.Attributes.Append(timestampAttribute);
				chatMessageNode.InnerXml = message;
				// Runs after InnerXml is set and before the node is attached, so only emo/link
				// elements and text reach the rendered document.
				this.RestrictMessageMarkup(chatMessageNode);
				this.rootNode.AppendChild(chatMessageNode);
				this.UpdateChatPanel();
			}
			catch (Exception ex)
			{
				this.logger.Error(ex);
			}
		}

		/// <summary>
		/// Calls itself again on the UI thread when called from another thread. It empties the XML
		/// log and resets the page and input box, but the empty log is not rendered; the base page
		/// is shown instead.
		/// </summary>
		[STAThread]
		public void Clear()
		{
			try
			{
				if (this.webChat != null)
				{
					if (this.webChat.InvokeRequired)
					{
						ClearCallback d = new ClearCallback(this.Clear);
						this.Invoke(d);
					}
					else
					{
						// RemoveAll drops both the children and any attributes of the chat root.
						this.rootNode.RemoveAll();
						if ((this.webChat != null) && (this.rtxtMessage != null))
						{
							this.webChat.DocumentText = BaseHtmlDocument;
							this.rtxtMessage.Text = string.Empty;
						}
					}
				}
			}
			catch (Exception ex)
			{
				this.logger.Error(ex);
			}
		}

		/// <summary>
		/// Writes the whole log as stylesheet output to the file, with emoticon images pointing to
		/// a web folder instead of the local one; no font parameters are passed.
		/// </summary>
		public void SaveConversation(string fileName)
		{
			using (StreamWriter sw = new StreamWriter(fileName))
			{
				XsltArgumentList argList = new XsltArgumentList();
				argList.AddParam("emoticonsFolder", string.Empty,
					"http://www.cardgame.example/images/emoticons/");
				this.transformer.Transform(this.document, argList, sw);
				sw.Flush();
				sw.Close();
			}
		}

		/// <summary>
		/// Like the other overload, but also passes header and, only when excludeChat is true, an
		/// excludeChat parameter set to "true"; the stylesheet decides what they change.
		/// </summary>
		public void SaveConversation(string fileName, string header, bool excludeChat)
		{
			using (StreamWriter sw = new StreamWriter(fileName))
			{
				XsltArgumentList argList = new XsltArgumentList();
				argList.AddParam("emoticonsFolder", string.Empty,
					"http://www.cardgame.example/images/emoticons/");
				argList.AddParam("header", string.Empty, header);
				if (excludeChat)
				{
					argList.AddParam("excludeChat", string.Empty, "true");
				}
				this.transformer.Transform(this.document, argList, sw);
				sw.Flush();
				sw.Close();
			}
		}
		#endregion

		#region Protected Events

		/// <summary>
		/// Copies nothing: subscribers get this panel as sender and the markup text built in
		/// OnSendMessage.
		/// </summary>
		protected virtual void OnMessageSent(ChatPanelEventArgs e)
		{
			if (MessageSent != null)
			{
				MessageSent(this, e);
			}
		}

		protected virtual void OnSavingConversation(EventArgs e)
		{
			if (SavingConversation != null)
			{
				SavingConversation(this, e);
			}
		}

		#endregion

		#region Private Events

		/// <summary>
		/// Sends nothing when the trimmed text is empty or sending is blocked. Clearing the box
		/// fires OnTextChanged, which disables the button, and anti-flood then also blocks the
		/// Enter key until the timer ticks.
		/// </summary>
		private void OnSendMessage(object sender, EventArgs e)
		{
			string originalMessage = this.rtxtMessage.Text.Trim();
			// Emoticons are counted on the raw text, before escaping, so the & and < rows of the
			// table count only in their typed form.
			originalMessage = this.AntiFloodText(originalMessage);
			if (originalMessage.Length > 0)
			{
				if (this.canSendMessage)
				{
					// The raised message is markup (escaped text plus emo and link elements),
					// which AppendUserMessage loads as XML.
					string message = this.ParseForEmoticons(originalMessage);
					ChatPanelEventArgs ev = new ChatPanelEventArgs(message);
					this.OnMessageSent(ev);
					this.rtxtMessage.Text = string.Empty;
					this.rtxtMessage.Focus();
					if (this.AntiFloodEnabled)
					{
						this.canSendMessage = false;
						this.btnSendMessage.Enabled = false;
						this.antiFloodTimer.Enabled = true;
					}
				}
			}
		}

		/// <summary>
		/// Enter sends only while sending is allowed; otherwise Handled stays false and the key
		/// reaches the box like any other.
		/// </summary>
		private void OnKeyPress(object sender, KeyPressEventArgs e)
		{
			if (e.KeyChar == '\r')
			{
				if (this.canSendMessage)
				{
					e.Handled = true;
					this.OnSendMessage(this, EventArgs.Empty);
				}
			}
		}

		/// <summary>
		/// Reads the registry on every call so that a changed setting applies to the next incoming
		/// message without a restart.
		/// </summary>
		private bool EmoticonsEnabled()
		{
			string emoticonsKeyName = "Software\\LorraNor.it\\LorraNor\\General\\Emoticons";
			this.emoticonsEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(emoticonsKeyName, true));
			return this.emoticonsEnabled;
		}

		/// <summary>
		/// Converte una stringa composta dalle emoticon gestite nello stringa di rappresentazione regex
		/// </summary>
		/// <returns>La stringa di rappresentazione delle emoticons gestite</returns>
		private string CreateRegexEmoticonString()
		{
			int lineMin = EmoticonsConversionTable.GetLowerBound(0);
			int lineMax = EmoticonsConversionTable.GetUpperBound(0);
			string retVal = "";

			for (int l = lineMin; l <= lineMax; l++)
			{
				// A "|" inside an entry, as in ":|", is escaped before the entry is joined, so the
				// later replacements never touch the "|" separators.
				retVal += "|" + EmoticonsConversionTable[l, 0].Replace("|", @"\|");
			}
			// No replacement adds a character that a later one rewrites, so each character is
			// escaped once: rows "(dog)" and ":|" give "|\(dog\)|:\|" here.
			retVal = retVal.Replace("^", @"\^");
			retVal = retVal.Replace("$", @"\$");
			retVal = retVal.Replace(".", @"\.");
			retVal = retVal.Replace("*", @"\*");
			retVal = retVal.Replace("+", @"\+");
			retVal = retVal.Replace("?", @"\?");
			retVal = retVal.Replace("@", @"\@");
			retVal = retVal.Replace("(", @"\(");
			retVal = retVal.Replace(")", @"\)");
			retVal = retVal.Replace("-", @"\-");

			// Drops the leading "|" left by the first row, giving "\(dog\)|:\|" in that example.
			return retVal.Substring(1);

		}

		/// <summary>
		/// With four or more emoticons, it keeps the first three, each with a space before it, and
		/// deletes the rest. ":):):):)" gives " :) :) :)". Fewer than four matches leave the text
		/// unchanged.
		/// </summary>
		private string AntiFloodText(string StrMsg)
		{
			string strmsgOut = StrMsg;
			MatchCollection mc = this.reEmoticons.Matches(strmsgOut);
			if (mc.Count >= 4)
			{
				// Walks from the last match to the first, so each edit is at or after the current
				// match and the indexes of earlier matches stay valid.
				for (int i = mc.Count - 1; i >= 0; i--)
				{
					Match match = mc[i];
					// Matches after the third are cut out; when one ends the string, only the part
					// before it is kept.
					if (i > 2)
					{
						if (match.Index + match.Length >= strmsgOut.Length)
						{
							strmsgOut = strmsgOut.Substring(0, match.Index);
						}
						else
						{
							strmsgOut = strmsgOut.Substring(0, match.Index) + strmsgOut.Substring(match.Index + match.Length);
						}
					}
					else
					{
						if (match.Index + match.Length >= strmsgOut.Length)
						{
							strmsgOut = strmsgOut.Substring(0, match.Index) + " " + match.Value;
						}
						else
						{
							strmsgOut = strmsgOut.Substring(0, match.Index) + " " + strmsgOut.Substring(match.Index);
						}
					}
				}
			}
			return strmsgOut;
		}

		/// <summary>
		/// The button is enabled only for non-blank text while sending is allowed, and it is not
		/// re-enabled by the timer tick alone.
		/// </summary>
		private void OnTextChanged(object sender, EventArgs e)
		{
			string originalMessage = this.rtxtMessage.Text.Trim();
			if (originalMessage.Length > 0)
			{
				if (this.canSendMessage)
				{
					this.btnSendMessage.Enabled = true;
				}
			}
			else
			{
				this.btnSendMessage.Enabled = false;
			}
		}

		#endregion

		private void toolStripSave_Click(object sender, EventArgs e)
		{
			this.OnSavingConversation(EventArgs.Empty);
		}

		/// <summary>
		/// Only lifts the block; the button comes back on the next text change.
		/// </summary>
		private void OnAntiFloodTimer(object sender, EventArgs e)
		{
			this.canSendMessage = true;
			this.antiFloodTimer.Enabled = false;
		}

		// Aggiorna l'area scritta automaticamente alla fine del caricamento
		private void OnDocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
		{
			if (this.autoScrollEnabled)
			{
				// Ultima posizione disponibile nella chat
				HtmlElement bottomElement = this.webChat.Document.GetElementById("bottom");
				// The element with id "bottom" exists only if the stylesheet outputs it; without
				// it no scrolling happens.
				if (bottomElement != null)
				{
					bottomElement.ScrollIntoView(true);
				}
			}
			else
			{
				// Riposiziona allo scrolling precedente
				this.webChat.Document.Window.ScrollTo(0, this.currentScrollPosition);				
			}
		}

		/// <summary>
		/// Adds the chosen emoticon text at the end of the input, puts the caret after it, and
		/// closes the picker.
		/// </summary>
		private void OnEmoticonSelected(object sender, EmoticonSelectedEventArgs e)
		{
			this.rtxtMessage.Text += e.SelectedEmoticon;
			this.rtxtMessage.SelectionStart = this.rtxtMessage.Text.Length;
			this.rtxtMessage.SelectionLength = 0;
			this.rtxtMessage.Focus();
			this.toolStripEmoticons.DropDown.Close(ToolStripDropDownCloseReason.ItemClicked);
		}

		#region Private Methods

		/// <summary>
		/// Used with Invoke so that Clear and UpdateChatPanel can run themselves again on the UI
		/// thread.
		/// </summary>
		private delegate void ClearCallback();

		private delegate void UpdateChatPanelCallback();

		/// <summary>
		/// Does nothing until the browser control is created; messages added before then stay in
		/// the document and show on the next render. Each call transforms the whole log again, so
		/// cost grows with the number of messages.
		/// </summary>
		[STAThread]
		private void UpdateChatPanel()
		{
			if (this.webChat != null && this.webChat.Created)
			{
				if (this.webChat.InvokeRequired)
				{
					UpdateChatPanelCallback d = new UpdateChatPanelCallback(this.UpdateChatPanel);
					this.Invoke(d);
				}
				else
				{
					// Checked again because the browser may have been destroyed before the
					// marshalled call ran.
					if (this.webChat != null && this.webChat.Created)
					{
						StringBuilder sb = new StringBuilder();
						StringWriter sw = new StringWriter(sb);
						XsltArgumentList argList = new XsltArgumentList();
						argList.AddParam("emoticonsFolder", string.Empty,
							this.emoticonsFolder);
						argList.AddParam("fontName", string.Empty, ChatPanel.fontName);
						argList.AddParam("fontColor", string.Empty, ChatPanel.fontColor);
						argList.AddParam("fontSize", string.Empty, ChatPanel.fontSize);
						this.transformer.Transform(this.document, argList, sw);
						sw.Flush();
						sw.Close();
						// Saves the offset before DocumentText is replaced, because the new page
						// opens at the top.
						if (!this.autoScrollEnabled)
						{
							this.currentScrollPosition = this.webChat.Document.Body.ScrollTop;
						}
						// Loading is asynchronous; scrolling happens later in OnDocumentCompleted.
						this.webChat.DocumentText = sb.ToString();
						if (this.Parent.ContainsFocus)
						{
							this.rtxtMessage.Focus();
						}
					}
				}
			}
		}

		/// <summary>
		/// Gives XML-safe markup: text escaped, URLs as link elements, emoticons as emo elements.
		/// "(&amp;)" becomes "(&amp;amp;)" and then matches the row that gives id "(dog)".
		/// </summary>
		private string ParseForEmoticons(string originalMessage)
		{
			// & must be escaped first; otherwise the & of "&lt;" would be escaped a second time.
			string retVal = originalMessage.Replace("&", "&amp;");
			retVal = retVal.Replace("<", "&lt;");
			retVal = retVal.Replace(">", "&gt;");

			// URLs are turned into tags before emoticons, so an emoticon inside a URL sits inside
			// a tag and is left alone.
			retVal = this.ParseForUrls(retVal);

			int lineMin = EmoticonsConversionTable.GetLowerBound(0);
			int lineMax = EmoticonsConversionTable.GetUpperBound(0);

			// At each position the emoticon alternative is tried before the entity and tag
			// alternatives. That lets rows like "&lt;:o)" match, while other entities, link tags
			// and emo tags written by earlier rows pass through unchanged.
			for (int l = lineMin; l <= lineMax; l++)
			{
				string plainEmoticon = EmoticonsConversionTable[l, 0];
				string replacingEmoticon = string.Format("<emo id=\"{0}\" />", EmoticonsConversionTable[l, 1]);
				// Entità e tag già scritti (&lt;, <link url="..." />) restano come sono
				retVal = Regex.Replace(retVal, Regex.Escape(plainEmoticon) + "|&\\w+;|<[^>]*>", m => m.Value == plainEmoticon ? replacingEmoticon : m.Value);
			}

			return retVal;
		}

		// Mantiene solo testo ed elementi emo/link generati da ParseForEmoticons
		private void RestrictMessageMarkup(XmlElement messageNode)
		{
			// Goes backwards so that removing or replacing a child does not shift the children
			// still to be visited; only direct children are checked.
			for (int i = messageNode.ChildNodes.Count - 1; i >= 0; i--)
			{
				XmlNode child = messageNode.ChildNodes[i];
				switch (child.NodeType)
				{
					case XmlNodeType.Text:
					case XmlNodeType.CDATA:
					case XmlNodeType.Whitespace:
					case XmlNodeType.SignificantWhitespace:
						continue;
					case XmlNodeType.Element:
						// An element is kept only as an empty emo or link element, and only its id
						// or url attribute survives, so `<emo id=":)" x="1" />` loses x.
						string allowedAttribute = child.Name == "emo" ? "id" : (child.Name == "link" ? "url" : null);
						if (allowedAttribute != null && !child.HasChildNodes)
						{
							for (int a = child.Attributes.Count - 1; a >= 0; a--)
							{
								if (child.Attributes[a].Name != allowedAttribute)
								{
									child.Attributes.RemoveAt(a);
								}
							}
						}
						else
						{
							// Any other element, or an emo/link element with content, is flattened
							// to its text: `<b>hi</b>` becomes "hi".
							messageNode.ReplaceChild(this.document.CreateTextNode(child.InnerText), child);
						}
						break;
					default:
						// Node types not listed above, such as comments and processing
						// instructions, are dropped.
						messageNode.RemoveChild(child);
						break;
				}
			}
		}

		private string ParseForUrls(string originalMessage)
		{
			Regex reUrl = new Regex(@"(?<url>((\w+://)|(www\.))[^ ""]+)", RegexOptions.Compiled | RegexOptions.IgnoreCase);
			return reUrl.Replace(originalMessage, "<link url=\"${url}\" />");
		}

		#endregion

		#region Events

		public event ChatPanelEventHandler MessageSent;

		public event EventHandler SavingConversation;

		#endregion

		/// <summary>
		/// CheckOnClick already flips the check mark, so this only keeps the flag and labels in
		/// step with it.
		/// </summary>
		private void toolStripAutoScroll_Click(object sender, EventArgs e)
		{
			this.autoScrollEnabled = !this.autoScrollEnabled;
			if (this.autoScrollEnabled)
			{
				this.toolStripAutoScroll.ToolTipText = "Disabilita scorrimento automatico";
				this.toolStripAutoScroll.Text = "Disabilita scorrimento automatico";
			}
			else
			{
				this.toolStripAutoScroll.ToolTipText = "Abilita scorrimento automatico";
				this.toolStripAutoScroll.Text = "Abilita scorrimento automatico";
			}
		}

		private void toolStripClear_Click(object sender, EventArgs e)
		{
			this.Clear();
		}

		/// <summary>
		/// The anti-flood timer is created in code and not added to components, so it is disposed
		/// separately.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			if (disposing)
			{
				this.antiFloodTimer.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[STAThread]
		private void InitializeComponent()
		{
			ComponentResourceManager resources = new ComponentResourceManager(typeof(ChatPanel));
			this.tableLayoutPanel1 = new TableLayoutPanel();
			this.tableLayoutPanel2 = new TableLayoutPanel();
			this.rtxtMessage = new RichTextBox();
			this.btnSendMessage = new Button();
			this.toolStrip1 = new ToolStrip();
			this.toolStripEmoticons = new ToolStripDropDownButton();
			this.toolStripSave = new ToolStripButton();
			this.toolStripAutoScroll = new ToolStripButton();
			this.toolStripClear = new ToolStripButton();
			this.webChat = new WebBrowser();
			this.tableLayoutPanel1.SuspendLayout();
			this.tableLayoutPanel2.SuspendLayout();
			this.toolStrip1.SuspendLayout();
			this.SuspendLayout();
			// 
			// tableLayoutPanel1
			// 
			this.tableLayoutPanel1.ColumnCount = 1;
			this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			this.tableLayoutPanel1.Controls.Add(this.tableLayoutPanel2, 0, 2);
			this.tableLayoutPanel1.Controls.Add(this.toolStrip1, 0, 1);
			this.tableLayoutPanel1.Controls.Add(this.webChat, 0, 0);
			this.tableLayoutPanel1.Dock = DockStyle.Fill;
			this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
			this.tableLayoutPanel1.Name = "tableLayoutPanel1";
			this.tableLayoutPanel1.RowCount = 3;
			this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
			this.tableLayoutPanel1.RowStyles.Add(new RowStyle());
			this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 70F));
			this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
			this.tableLayoutPanel1.Size = new System.Drawing.Size(434, 367);
			this.tableLayoutPanel1.TabIndex = 0;
			// 
			// tableLayoutPanel2
			// 
			this.tableLayoutPanel2.ColumnCount = 2;
			this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle());
			this.tableLayoutPanel2.Controls.Add(this.rtxtMessage, 0, 0);
			this.tableLayoutPanel2.Controls.Add(this.btnSendMessage, 1, 0);
			this.tableLayoutPanel2.Dock = DockStyle.Fill;
			this.tableLayoutPanel2.Location = new System.Drawing.Point(0, 297);
			this.tableLayoutPanel2.Margin = new Padding(0);
			this.tableLayoutPanel2.Name = "tableLayoutPanel2";
			this.tableLayoutPanel2.RowCount = 1;
			this.tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
			this.tableLayoutPanel2.Size = new System.Drawing.Size(434, 70);
			this.tableLayoutPanel2.TabIndex = 3;
			// 
			// rtxtMessage
			// 
			this.rtxtMessage.Dock = DockStyle.Fill;
			this.rtxtMessage.Font = new System.Drawing.Font("Tahoma",
				11.25F,
				System.Drawing.FontStyle.Regular,
				System.Drawing.GraphicsUnit.Point,
				((byte)(0)));
			this.rtxtMessage.Location = new System.Drawing.Point(3, 3);
			this.rtxtMessage.MaxLength = 1024;
			this.rtxtMessage.Name = "rtxtMessage";
			this.rtxtMessage.Size = new System.Drawing.Size(363, 64);
			this.rtxtMessage.TabIndex = 1;
			this.rtxtMessage.Text = "";
			// 
			// btnSendMessage
			// 
			this.btnSendMessage.Location = new System.Drawing.Point(372, 3);
			this.btnSendMessage.Name = "btnSendMessage";
			this.btnSendMessage.Size = new System.Drawing.Size(59, 64);
			this.btnSendMessage.TabIndex = 2;
			this.btnSendMessage.Text = "&Invia";
			this.btnSendMessage.UseVisualStyleBackColor = true;
			// 
			// toolStrip1
			// 
			this.toolStrip1.BackColor = System.Drawing.SystemColors.Control;
			this.toolStrip1.GripStyle = ToolStripGripStyle.Hidden;
			this.toolStrip1.Items.AddRange(new ToolStripItem[] {
            this.toolStripEmoticons,
            this.toolStripSave,
            this.toolStripAutoScroll,
            this.toolStripClear});
			this.toolStrip1.Location = new System.Drawing.Point(0, 272);
			this.toolStrip1.Name = "toolStrip1";
			this.toolStrip1.RenderMode = ToolStripRenderMode.System;
			this.toolStrip1.Size = new System.Drawing.Size(434, 25);
			this.toolStrip1.TabIndex = 2;
			this.toolStrip1.Text = "toolStrip1";
			// 
			// toolStripEmoticons
			// 
			this.toolStripEmoticons.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.toolStripEmoticons.Image = ((System.Drawing.Image)(resources.GetObject("toolStripEmoticons.Image")));
			this.toolStripEmoticons.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.toolStripEmoticons.Name = "toolStripEmoticons";
			this.toolStripEmoticons.Size = new System.Drawing.Size(29, 22);
			this.toolStripEmoticons.Text = "Emoticons";
			this.toolStripEmoticons.ToolTipText = "Seleziona un\'emoticon";
			// 
			// toolStripSave
			// 
			this.toolStripSave.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.toolStripSave.Image = ((System.Drawing.Image)(resources.GetObject("toolStripSave.Image")));
			this.toolStripSave.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.toolStripSave.Name = "toolStripSave";
			this.toolStripSave.Size = new System.Drawing.Size(23, 22);
			this.toolStripSave.Text = "Salva conversazione";
			this.toolStripSave.Click += new EventHandler(this.toolStripSave_Click);
			// 
			// toolStripAutoScroll
			// 
			this.toolStripAutoScroll.Checked = true;
			this.toolStripAutoScroll.CheckOnClick = true;
			this.toolStripAutoScroll.CheckState = CheckState.Checked;
			this.toolStripAutoScroll.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.toolStripAutoScroll.Image = global::VelveMex.LorraNor.ClientApplication.Controls.Properties.Resources.Pushpin;
			this.toolStripAutoScroll.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.toolStripAutoScroll.Name = "toolStripAutoScroll";
			this.toolStripAutoScroll.Size = new System.Drawing.Size(23, 22);
			this.toolStripAutoScroll.Text = "Abilita / Disabilita scorrimento automatico";
			this.toolStripAutoScroll.Click += new EventHandler(this.toolStripAutoScroll_Click);
			// 
			// toolStripClear
			// 
			this.toolStripClear.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.toolStripClear.Image = ((System.Drawing.Image)(resources.GetObject("toolStripClear.Image")));
			this.toolStripClear.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.toolStripClear.Name = "toolStripClear";
			this.toolStripClear.Size = new System.Drawing.Size(23, 22);
			this.toolStripClear.Text = "Cancella la chat";
			this.toolStripClear.Click += new EventHandler(this.toolStripClear_Click);
			// 
			// webChat
			// 
			this.webChat.AllowWebBrowserDrop = false;
			this.webChat.Dock = DockStyle.Fill;
			this.webChat.IsWebBrowserContextMenuEnabled = false;
			this.webChat.Location = new System.Drawing.Point(3, 3);
			this.webChat.MinimumSize = new System.Drawing.Size(20, 20);
			this.webChat.Name = "webChat";
			this.webChat.ScriptErrorsSuppressed = true;
			this.webChat.Size = new System.Drawing.Size(428, 266);
			this.webChat.TabIndex = 4;
			this.webChat.WebBrowserShortcutsEnabled = false;
			// 
			// ChatPanel
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.Controls.Add(this.tableLayoutPanel1);
			this.Name = "ChatPanel";
			this.Size = new System.Drawing.Size(434, 367);
			this.tableLayoutPanel1.ResumeLayout(false);
			this.tableLayoutPanel1.PerformLayout();
			this.tableLayoutPanel2.ResumeLayout(false);
			this.toolStrip1.ResumeLayout(false);
			this.toolStrip1.PerformLayout();
			this.ResumeLayout(false);
		}
		#endregion

	}
}
