using System;

namespace VelveMex.CommunicationLayer.Server
{
	/// <summary>
	/// A user connected to the server.
	/// </summary>
	public class ServerUser : BaseUser
	{
		/// <summary>
		/// Constructor.
		/// </summary>
		public ServerUser(Guid userId, string username, bool isadmin, bool ishiddenobserver, UserRole role):base(userId, username, isadmin, ishiddenobserver, role)
		{
		}
		
		/// <summary>
		/// Sends a message addressed to this user.
		/// </summary>
		public override void SendMessage(IMessage message)
		{
			message.DestinationId = this.UserId;
			
			base.SendMessage(message);
		}
	}
}
