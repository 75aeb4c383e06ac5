using System;

namespace VelveMex.CommunicationLayer
{
	/// <summary>
	/// Status codes carried by the responses of the communication protocol.
	/// </summary>
	public enum CommProtocolStatusCodes
	{
		None = 0,
		Ok = 200,
		InvalidCredentials = 400,
		AlreadyConnected = 401,
		NotFound = 404,
		OutTimeRange = 406,
		InternalError = 500,
		NotImplemented = 501
	}

	/// <summary>
	/// Raised on the client side when the server answers a command with an error.
	/// </summary>
	public class CommProtocolException : Exception
	{
		private int statusCode;

		public CommProtocolException(int code, int statusCode):base(string.Format("Command {0} refused with status {1}", code, statusCode))
		{
			this.statusCode = statusCode;
		}

		public int StatusCode{get{return statusCode;}}
	}
}
