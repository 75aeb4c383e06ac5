using System;

namespace VelveMex.LorraNor.ClientApplication.Controls
{
	public delegate void UsersListEventHandler(object sender, UsersListEventArgs e);

	/// <summary>
	/// The user of the row a UsersListView context-menu item acted on.
	/// </summary>
	public class UsersListEventArgs : EventArgs
	{
		private Guid userId;
		private string userName;
		private int userKey;

		public UsersListEventArgs(Guid userId, string userName, int userKey)
		{
			this.userId = userId;
			this.userName = userName;
			this.userKey = userKey;
		}

		public Guid UserId { get { return this.userId; } }

		public string UserName { get { return this.userName; } }

		public int UserKey { get { return this.userKey; } }
	}
}
