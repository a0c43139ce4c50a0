using System;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Text;

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{
	/// <summary>
	/// A line-based TCP connection (plain or SSL) to a mail server, as the own POP3 client uses it.
	/// </summary>
	public class StreamHandler
	{
		public enum StreamHandlerStatus { Disconnected, Connecting, Connected }
		public delegate void StatusChangedEventHandler(StreamHandlerStatus NewStatus);
		public delegate void RemoteCertificateCheckedEventHandler();
		public delegate void ErrorOccuredEventHandler(string ErrorMessage);
		public event StatusChangedEventHandler StatusChanged;
		public event RemoteCertificateCheckedEventHandler RemoteCertificateChecked;
		public event ErrorOccuredEventHandler ErrorOccured;

		public bool bUseTls12;
		public StreamHandlerStatus Status { get; private set; }
		public int BytesSent { get; private set; }
		public int BytesReceived { get; private set; }
		public int ConnectionDuration { get { return mdtConnected == DateTime.MinValue ? 0 : (int)(DateTime.Now - mdtConnected).TotalSeconds; } }

		private readonly string msHost;
		private readonly int mlPort;
		private readonly bool mbUseSSL;
		private TcpClient moClient;
		private Stream moStream;
		private DateTime mdtConnected = DateTime.MinValue;

		public StreamHandler(string Host, int Port, bool UseSSL)
		{
			msHost = Host;
			mlPort = Port != 0 ? Port : (UseSSL ? 995 : 110);
			mbUseSSL = UseSSL;
		}

		/// <summary>
		/// Opens the connection; false (ErrorOccured raised) when the server can't be reached.
		/// </summary>
		public bool Connect(int ReceiveTimeout, int SendTimeout)
		{
			mSetStatus(StreamHandlerStatus.Connecting);
			try
			{
				moClient = new TcpClient();
				moClient.ReceiveTimeout = ReceiveTimeout;
				moClient.SendTimeout = SendTimeout;
				moClient.Connect(msHost, mlPort);
				moStream = moClient.GetStream();
				if (mbUseSSL)
				{
					SslStream oSsl = new SslStream(moStream, false, (s, c, ch, e) => { RemoteCertificateChecked?.Invoke(); return e == SslPolicyErrors.None; });
					oSsl.AuthenticateAsClient(msHost, null, bUseTls12 ? SslProtocols.Tls12 : SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, false);
					moStream = oSsl;
				}
				mdtConnected = DateTime.Now;
				mSetStatus(StreamHandlerStatus.Connected);
				return true;
			}
			catch (Exception ex)
			{
				ErrorOccured?.Invoke(ex.Message);
				Disconnect();
				return false;
			}
		}

		public void Disconnect()
		{
			moStream?.Dispose();
			moClient?.Close();
			moStream = null;
			moClient = null;
			mSetStatus(StreamHandlerStatus.Disconnected);
		}

		/// <summary>
		/// Sends a command line; with ReadResponse the server's one-line reply is returned.
		/// </summary>
		public string SendMessage(string sMessage, bool ReadResponse)
		{
			byte[] ab = Encoding.ASCII.GetBytes(sMessage + "\r\n");
			moStream.Write(ab, 0, ab.Length);
			BytesSent += ab.Length;
			return ReadResponse ? ReadLine() : "";
		}

		/// <summary>
		/// One reply line without its CRLF.
		/// </summary>
		public string ReadLine()
		{
			return Encoding.ASCII.GetString(mReadUntil(new byte[] { 13, 10 }, false));
		}

		/// <summary>
		/// A multi-line reply up to sTerminator (CRLF "." CRLF); "" reads one line. bSkipStatusLine
		/// drops the "+OK" line and undoes the dot-stuffing, so only the data is returned.
		/// </summary>
		public byte[] ReadAll(string sTerminator, bool bSkipStatusLine, bool bKeepTerminator)
		{
			if (sTerminator == "")
				return mReadUntil(new byte[] { 13, 10 }, true);
			if (bSkipStatusLine && !ReadLine().StartsWith("+OK"))
				return null;
			byte[] abData = mReadUntil(Encoding.ASCII.GetBytes(sTerminator.Substring(2)), bKeepTerminator);
			if (!bSkipStatusLine)
				return abData;
			string sData = Encoding.GetEncoding("ISO-8859-1").GetString(abData);
			sData = sData.Replace("\r\n..", "\r\n.");
			if (sData.StartsWith(".."))
				sData = sData.Substring(1);
			return Encoding.GetEncoding("ISO-8859-1").GetBytes(sData);
		}

		private byte[] mReadUntil(byte[] abEnd, bool bKeepEnd)
		{
			MemoryStream oLine = new MemoryStream();
			int lMatched = 0;
			// A terminator of "." CRLF counts only at the start of a line.
			bool bLineStart = true;
			while (true)
			{
				int b = moStream.ReadByte();
				if (b < 0)
					throw new IOException("Connection closed by " + msHost);
				BytesReceived++;
				oLine.WriteByte((byte)b);
				if (b == abEnd[lMatched] && (lMatched > 0 || abEnd.Length == 2 || bLineStart))
					lMatched++;
				else
					lMatched = b == abEnd[0] && (abEnd.Length == 2 || bLineStart) ? 1 : 0;
				bLineStart = b == 10;
				if (lMatched == abEnd.Length)
				{
					byte[] ab = oLine.ToArray();
					if (bKeepEnd)
						return ab;
					byte[] abOut = new byte[ab.Length - abEnd.Length];
					Array.Copy(ab, abOut, abOut.Length);
					return abOut;
				}
			}
		}

		private void mSetStatus(StreamHandlerStatus lStatus)
		{
			Status = lStatus;
			StatusChanged?.Invoke(lStatus);
		}
	}
}
