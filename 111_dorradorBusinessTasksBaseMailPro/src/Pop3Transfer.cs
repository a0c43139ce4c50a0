using System;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3Transfer
{
	/// <summary>
	/// What PopClient asks of a POP3 connection, whichever client makes it: log in, read
	/// message info, headers and messages by sequence number, delete, log out.
	/// </summary>
	public abstract class Handler
	{
		public string LoginMessage = "";
		public string LogoutMessage = "";
		public string LastMessage = "";
		public string ErrorMessage = "";
		public int MessageCount;
		public long MailboxSize;
		public object Status { get { return mStatus(); } }

		protected virtual object mStatus() { return null; }
		public abstract bool gbLogin(string User, string Password, string sClientId);
		public abstract void Logout();
		public abstract KeyValuePair<string, long> gGetMessageInfo(int lSequenceNumber);
		public abstract byte[] gGetMessageHeaders(int lSequenceNumber);
		public abstract byte[] gGetMessage(int lSequenceNumber);
		public abstract bool gbDeleteMessage(int lSequenceNumber);
	}

	/// <summary>
	/// The POP3 client of folders not yet switched to UseNewPOP3: the same protocol client,
	/// connected on construction.
	/// </summary>
	public class Pop3Client : Pop3.POP3Handler
	{
		public Pop3Client(string sUser, string sPassword, string sServer, int lPort) : base(sServer, lPort)
		{
		}
	}

	/// <summary>
	/// The server refused the login.
	/// </summary>
	public class Pop3LoginException : Exception
	{
	}
}
