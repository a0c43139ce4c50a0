// Stand-in for the Rebex mail components (Rebex.Net Pop3/TLS, Rebex.Mail, Rebex.Security.Certificates),
// a paid library that is not used here: only the members the mail providers call. The POP3 client
// hands the protocol work to MailKit.
using System;
using System.IO;
using MailKit.Security;

namespace Rebex.Net
{
	public enum SslMode { None, Implicit, Explicit }

	public enum Pop3Authentication { Auto, Clear, Apop, CramMD5, OAuth2 }

	[Flags]
	public enum Pop3ListFields { SequenceNumber = 1, UniqueId = 2, Size = 4 }

	public class Pop3MessageInfo
	{
		public int SequenceNumber { get; internal set; }
		public string UniqueId { get; internal set; }
		public long Length { get; internal set; }
	}

	public class Pop3MessageCollection : System.Collections.Generic.List<Pop3MessageInfo>
	{
	}

	public class Pop3 : IDisposable
	{
		private readonly MailKit.Net.Pop3.Pop3Client moClient = new MailKit.Net.Pop3.Pop3Client();

		public bool IsConnected { get { return moClient.IsConnected; } }

		public string Connect(string sServer) { return Connect(sServer, 110, SslMode.None); }
		public string Connect(string sServer, int lPort) { return Connect(sServer, lPort, SslMode.None); }

		public string Connect(string sServer, int lPort, SslMode lMode)
		{
			moClient.Connect(sServer, lPort, lMode == SslMode.Implicit ? SecureSocketOptions.SslOnConnect : lMode == SslMode.Explicit ? SecureSocketOptions.StartTls : SecureSocketOptions.None);
			// The answer is a fixed +OK, whereas Rebex returns the server's response.
			return "+OK";
		}

		public void Login(string sUser, string sPassword, Pop3Authentication lMethod)
		{
			if (lMethod == Pop3Authentication.Apop)
				moClient.AuthenticationMechanisms.Clear();
			else if (lMethod != Pop3Authentication.Auto)
				moClient.AuthenticationMechanisms.RemoveWhere(s => !s.Equals(lMethod == Pop3Authentication.CramMD5 ? "CRAM-MD5" : "PLAIN", StringComparison.OrdinalIgnoreCase));
			moClient.Authenticate(sUser, sPassword);
		}

		// The handler's token is the SASL XOAUTH2 answer ("user=..^Aauth=Bearer ..^A^A", base64): MailKit's
		// XOAUTH2 sends the same answer from its user and access token.
		public void Login(string sToken, Pop3Authentication lMethod)
		{
			if (string.IsNullOrEmpty(sToken)) throw new ArgumentException("No OAuth2 token for the login.", "sToken");
			string[] asPart = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(sToken)).Split('\u0001');
			moClient.Authenticate(new SaslMechanismOAuth2(asPart[0].Substring(5), asPart[1].Substring(12)));
		}

		public int GetMessageCount() { return moClient.Count; }

		public long GetMailboxSize()
		{
			long lSize = 0;
			foreach (int l in moClient.GetMessageSizes()) lSize += l;
			return lSize;
		}

		public Pop3MessageInfo GetMessageInfo(int lSequenceNumber, Pop3ListFields lFields)
		{
			// lFields is ignored: the UID and size are always fetched and filled in, whereas Rebex
			// fills only the fields asked for.
			return new Pop3MessageInfo { SequenceNumber = lSequenceNumber, UniqueId = moClient.GetMessageUid(lSequenceNumber - 1), Length = moClient.GetMessageSize(lSequenceNumber - 1) };
		}

		public Pop3MessageCollection GetMessageList(Pop3ListFields lFields)
		{
			Pop3MessageCollection colList = new Pop3MessageCollection();
			for (int i = 1; i <= moClient.Count; i++)
				colList.Add(GetMessageInfo(i, lFields));
			return colList;
		}

		public long GetMessageHeaders(int lSequenceNumber, Stream oStream)
		{
			return mlCopy(lSequenceNumber, true, oStream);
		}

		public long GetMessage(int lSequenceNumber, Stream oStream)
		{
			return mlCopy(lSequenceNumber, false, oStream);
		}

		private long mlCopy(int lSequenceNumber, bool bHeadersOnly, Stream oStream)
		{
			long lStart = oStream.Position;
			using (Stream oData = moClient.GetStream(lSequenceNumber - 1, bHeadersOnly))
				oData.CopyTo(oStream);
			return oStream.Position - lStart;
		}

		public void Delete(int lSequenceNumber) { moClient.DeleteMessage(lSequenceNumber - 1); }

		public string Disconnect()
		{
			moClient.Disconnect(true);
			return "+OK";
		}

		public void Dispose() { moClient.Dispose(); }
	}
}
