using System;
using System.ComponentModel;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// Event data about a user. Before a connection a handler may refuse it (Cancel, Reason)
	/// or set its name, rights and metadata.
	/// </summary>
	public class UserEventArgs : CancelEventArgs
	{
		private Guid userId;
		private string password = string.Empty;
		private IUser user;

		public UserEventArgs(Guid userId, string username, string password)
		{
			this.userId = userId;
			this.Username = username;
			this.password = password;
		}

		public UserEventArgs(IUser user):this(user.UserId, user.Username, user.IsAdmin, user.IsHiddenObserver)
		{
			this.user = user;
			this.Role = user.Role;
		}

		public UserEventArgs(Guid userId, string username, bool isAdmin, bool isHiddenObserver)
		{
			this.userId = userId;
			this.Username = username;
			this.IsAdmin = isAdmin;
			this.IsHiddenObserver = isHiddenObserver;
		}

		public Guid UserId{get{return userId;}}
		public string Password{get{return password;}}
		public IUser User{get{return user;}}
		public string Username{get;set;}
		public bool IsAdmin{get;set;}
		public bool IsHiddenObserver{get;set;}
		public UserRole Role{get;set;}
		public CommProtocolStatusCodes Reason{get;set;}
		/// <summary>
		/// The channel a user joined or left.
		/// </summary>
		public Guid ChannelId{get;set;}

		private string userMetadata = string.Empty;
		/// <summary>
		/// Metadata sent with the user-connected event.
		/// </summary>
		public string UserMetadata{get{return userMetadata;}set{userMetadata = value;}}
	}

	public delegate void UserEventHandler(object sender, UserEventArgs e);

	/// <summary>
	/// Asks for the match a user left while in progress: a handler sets the match and the position lost.
	/// </summary>
	public class LeavedMatchEventArgs : EventArgs
	{
		public string Username{get;set;}
		public Guid MatchGuid{get;set;}
		public int Position{get;set;}
	}

	public delegate void LeavedMatchEventHandler(object sender, LeavedMatchEventArgs e);

	public delegate void TorneoStatusEventHandler(object sender, TorneoStatusEventArgs e);
}
