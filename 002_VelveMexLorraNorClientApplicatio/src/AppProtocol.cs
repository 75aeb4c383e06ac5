using System;
using System.Security.Cryptography;
using System.Text;

namespace VelveMex.LorraNor.ClientApplication
{
	/// <summary>
	/// The data messages the program and the game server exchange through the communication layer: the code of
	/// each kind (the bodies are short XML elements, see the README) and the user ids.
	/// </summary>
	public static class AppProtocol
	{
		public const int Chat = 100, InstantMessage = 101, Trill = 102, Status = 103, Users = 104;
		public const int Tables = 110, CreateTable = 111, Table = 112, Sit = 113, Observe = 114, JoinUserTable = 115, Refused = 119;

		/// <summary>
		/// The seats' attribute names, in the order of the suspended match's position (North, East, South, West).
		/// </summary>
		public static readonly string[] Seats = { "n", "e", "s", "w" };

		/// <summary>
		/// A user's id: the same for a user name on every run and every client.
		/// </summary>
		public static Guid UserGuid(string userName)
		{
			using (MD5 md5 = MD5.Create())
			{
				return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(userName.ToLowerInvariant())));
			}
		}
	}
}
