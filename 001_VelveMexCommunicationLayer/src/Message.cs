using System;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// Kinds of message: a command asks, a document or an error answers it, an event is broadcast, data is routed.
	/// </summary>
	public enum MessageTypes
	{
		Command,
		Document,
		Error,
		Event,
		Data
	}

	/// <summary>
	/// A message travelling between a client and the server.
	/// </summary>
	public interface IMessage
	{
		MessageTypes Type{get;set;}
		int Code{get;set;}
		Guid CorrelationId{get;set;}
		Guid SenderId{get;set;}
		Guid DestinationId{get;set;}
		Guid ContainerId{get;set;}
		string Body{get;set;}
	}

	public class Message : IMessage
	{
		/// <summary>
		/// Destination of a data message meant for every connected user.
		/// </summary>
		public static readonly Guid Everyone = new Guid("ffffffff-ffff-ffff-ffff-ffffffffffff");

		public MessageTypes Type{get;set;}
		public int Code{get;set;}
		public Guid CorrelationId{get;set;}
		public Guid SenderId{get;set;}
		public Guid DestinationId{get;set;}
		public Guid ContainerId{get;set;}
		public string Body{get;set;}

		public Message(MessageTypes type, int code)
		{
			Type = type;
			Code = code;
			CorrelationId = Guid.NewGuid();
			Body = string.Empty;
		}

		public Message(MessageTypes type, int code, Guid senderId, Guid destinationId, Guid containerId, string body):this(type, code)
		{
			SenderId = senderId;
			DestinationId = destinationId;
			ContainerId = containerId;
			Body = body ?? string.Empty;
		}

		/// <summary>
		/// Copy of a message addressed to another destination.
		/// </summary>
		public static Message Copy(IMessage message, Guid destinationId)
		{
			Message copy = new Message(message.Type, message.Code, message.SenderId, destinationId, message.ContainerId, message.Body);
			copy.CorrelationId = message.CorrelationId;
			return copy;
		}

		/// <summary>
		/// The message as it travels on a connection.
		/// </summary>
		public static string ToXml(IMessage message)
		{
			XElement element = new XElement("message",
				new XAttribute("type", message.Type),
				new XAttribute("code", message.Code),
				new XAttribute("correlationId", message.CorrelationId),
				new XAttribute("senderId", message.SenderId),
				new XAttribute("destinationId", message.DestinationId),
				new XAttribute("containerId", message.ContainerId),
				message.Body ?? string.Empty);
			// Line breaks are written as character references, so a body's "\r\n" comes back as it was.
			StringBuilder xml = new StringBuilder();
			using(XmlWriter writer = XmlWriter.Create(xml, new XmlWriterSettings { OmitXmlDeclaration = true, NewLineHandling = NewLineHandling.Entitize }))
			{
				element.WriteTo(writer);
			}
			return xml.ToString();
		}

		public static Message FromXml(string xml)
		{
			XElement e = XElement.Parse(xml, LoadOptions.PreserveWhitespace);
			Message message = new Message((MessageTypes)Enum.Parse(typeof(MessageTypes), (string)e.Attribute("type")), (int)e.Attribute("code"),
				(Guid)e.Attribute("senderId"), (Guid)e.Attribute("destinationId"), (Guid)e.Attribute("containerId"), e.Value);
			message.CorrelationId = (Guid)e.Attribute("correlationId");
			return message;
		}
	}

	public class MessageEventArgs : EventArgs
	{
		private IMessage message;

		public MessageEventArgs(IMessage message)
		{
			this.message = message;
		}

		public IMessage Message{get{return message;}}
	}

	public delegate void MessageEventHandler(object sender, MessageEventArgs e);
}
