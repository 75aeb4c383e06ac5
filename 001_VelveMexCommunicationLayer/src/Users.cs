/*
 * Holds the users a container knows. BaseUser delivers messages through an ISession that the
 * server sets once the user has connected. UserCollection is a Hashtable keyed by UserId, wrapped
 * to be synchronized. UserDirectory is one static UserCollection shared by the whole process, and
 * the server transport uses it to find sessions by user id.
 */
using System;
using System.Collections;
using log4net;

namespace VelveMex.CommunicationLayer
{
	public enum UserRole
	{
		User,
		Administrator,
		Observer
	}

	/// <summary>
	/// A user known to a container.
	/// </summary>
	public interface IUser
	{
		Guid UserId{get;}
		string Username{get;}
		bool IsAdmin{get;}
		bool IsHiddenObserver{get;}
		UserRole Role{get;}
		void SendMessage(IMessage message);
	}

	public class BaseUser : IUser
	{
		private static readonly ILog logger = LogManager.GetLogger(typeof(BaseUser));
		private Guid userId;
		private string username;
		private bool isAdmin;
		private bool isHiddenObserver;
		private UserRole role;
		/// <summary>
		/// Starts empty so Metadata is never null unless set to null.
		/// </summary>
		private string metadata = string.Empty;

		public BaseUser(Guid userId, string username, bool isadmin, bool ishiddenobserver, UserRole role)
		{
			this.userId = userId;
			this.username = username;
			this.isAdmin = isadmin;
			this.isHiddenObserver = ishiddenobserver;
			this.role = role;
		}

		public Guid UserId{get{return userId;}}
		public string Username{get{return username;}}
		public bool IsAdmin{get{return isAdmin;}}
		public bool IsHiddenObserver{get{return isHiddenObserver;}}
		public UserRole Role{get{return role;}}

		/// <summary>
		/// The metadata of the user-connected event (client side).
		/// </summary>
		public string Metadata{get{return metadata;}set{metadata = value;}}

		/// <summary>
		/// The connection this user is reached through (server side).
		/// </summary>
		public ISession Session{get;set;}

		/// <summary>
		/// Sends a message to this user through its session.
		/// </summary>
		public virtual void SendMessage(IMessage message)
		{
			// The session is read once into a local, so a concurrent reset to null between the
			// check and the call cannot cause a NullReferenceException.
			ISession session = Session;

			if(session != null)
			{
				session.SendMessage(message);
			}
			else
			{
				logger.WarnFormat("User {0} has no session: message {1} {2} dropped", username, message.Type, message.Code);
			}
		}
	}

	/// <summary>
	/// A synchronized collection of users keyed by user id.
	/// </summary>
	public class UserCollection : IEnumerable
	{
		/// <summary>
		/// The synchronized wrapper makes single calls thread-safe but not enumeration. Code that
		/// iterates must lock SyncRoot, as GetUserByName and ServerChannel.SendMessage do.
		/// </summary>
		private Hashtable users = Hashtable.Synchronized(new Hashtable());

		public object SyncRoot{get{return users.SyncRoot;}}
		public int Count{get{return users.Count;}}

		public void AddUser(IUser user)
		{
			// The indexer overwrites an entry with the same id instead of throwing, so adding an
			// id twice keeps the last user.
			users[user.UserId] = user;
		}

		public void RemoveUser(Guid userId)
		{
			// Removing an id that is not present does nothing.
			users.Remove(userId);
		}

		public void Clear()
		{
			users.Clear();
		}

		public bool ContainsUser(Guid userId)
		{
			return users.ContainsKey(userId);
		}

		public bool ContainsUser(string username)
		{
			return GetUserByName(username) != null;
		}

		public IUser GetUserById(Guid userId)
		{
			// Returns null for an unknown id, because the Hashtable indexer yields null for a
			// missing key.
			return (IUser)users[userId];
		}

		/// <summary>
		/// A linear, case-sensitive scan that returns the first match in the table's order. Names
		/// are not kept unique here.
		/// </summary>
		public IUser GetUserByName(string username)
		{
			lock(users.SyncRoot)
			{
				foreach(IUser user in users.Values)
				{
					if(user.Username == username)
					{
						return user;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Not locked; callers must hold SyncRoot while enumerating.
		/// </summary>
		public IEnumerator GetEnumerator()
		{
			return users.Values.GetEnumerator();
		}
	}

	/// <summary>
	/// The server's process-wide directory of the connected users.
	/// </summary>
	public static class UserDirectory
	{
		/// <summary>
		/// Static, so it outlives containers and is shared by every test in the process; the tests
		/// empty it in Dispose.
		/// </summary>
		private static UserCollection users = new UserCollection();

		public static UserCollection GetUsers()
		{
			return users;
		}

		public static void AddUser(IUser user)
		{
			users.AddUser(user);
		}

		public static void RemoveUser(Guid userId)
		{
			users.RemoveUser(userId);
		}

		public static bool ContainsUser(Guid userId)
		{
			return users.ContainsUser(userId);
		}

		public static bool ContainsUser(string username)
		{
			return users.ContainsUser(username);
		}

		public static IUser GetUserById(Guid userId)
		{
			return users.GetUserById(userId);
		}
	}
}
