// Stand-in for Rebex's IMAP client (Rebex.Net.Imap, ImapFolder): only the members the IMAP
// provider (110) calls. The protocol work is handed to MailKit; messages are kept by their UID.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MailKit;
using MailKit.Search;
using MailKit.Security;
using MimeKit;

namespace Rebex.Net
{
	/// <summary>A server folder: its full name, message count and state.</summary>
	public class ImapFolder
	{
		public string Name { get; internal set; }
		public int TotalMessageCount { get; internal set; }
		public bool IsSelectable { get; internal set; }
		public bool IsSubscribed { get; internal set; }
	}

	public class Imap : IDisposable
	{
		private readonly MailKit.Net.Imap.ImapClient moClient = new MailKit.Net.Imap.ImapClient();
		private IMailFolder moSelected;

		public bool IsConnected { get { return moClient.IsConnected; } }

		public void Connect(string sServer, int lPort, SslMode lMode)
		{
			moClient.Connect(sServer, lPort, lMode == SslMode.Implicit ? SecureSocketOptions.SslOnConnect : lMode == SslMode.Explicit ? SecureSocketOptions.StartTls : SecureSocketOptions.None);
		}

		public void Login(string sUser, string sPassword) { moClient.Authenticate(sUser, sPassword); }

		public string Delimiter { get { return moRoot().DirectorySeparator.ToString(); } }

		public bool UniqueIdPlus { get { return moClient.Capabilities.HasFlag(MailKit.Net.Imap.ImapCapabilities.UidPlus); } }

		private IMailFolder moRoot() { return moClient.GetFolder(moClient.PersonalNamespaces[0]); }

		private IMailFolder moFolder(string sName) { return moClient.GetFolder(sName); }

		public bool FolderExists(string sName)
		{
			try { moFolder(sName); return true; }
			catch (FolderNotFoundException) { return false; }
		}

		public ImapFolder GetFolderInfo(string sName)
		{
			IMailFolder o = moFolder(sName);
			o.Status(StatusItems.Count);
			return moInfo(o);
		}

		private static ImapFolder moInfo(IMailFolder o)
		{
			return new ImapFolder { Name = o.FullName, TotalMessageCount = o.Count, IsSelectable = !o.Attributes.HasFlag(FolderAttributes.NoSelect), IsSubscribed = o.IsSubscribed };
		}

		public List<ImapFolder> GetFolderList()
		{
			return moClient.GetFolders(moClient.PersonalNamespaces[0], false).Select(moInfo).ToList();
		}

		public void CreateFolder(string sParent, string sName)
		{
			(string.IsNullOrEmpty(sParent) ? moRoot() : moFolder(sParent)).Create(sName, true);
		}

		public void DeleteFolder(string sName) { moFolder(sName).Delete(); }

		public void RenameFolder(string sOldName, string sNewName)
		{
			IMailFolder o = moFolder(sOldName);
			int lPos = sNewName.LastIndexOf(o.DirectorySeparator);
			o.Rename(lPos < 0 ? moRoot() : moFolder(sNewName.Substring(0, lPos)), lPos < 0 ? sNewName : sNewName.Substring(lPos + 1));
		}

		public void Subscribe(string sName) { moFolder(sName).Subscribe(); }
		public void Unsubscribe(string sName) { moFolder(sName).Unsubscribe(); }

		/// <summary>Opens the folder for reading and writing; its message count.</summary>
		public int SelectFolder(string sName)
		{
			moSelected = moFolder(sName);
			moSelected.Open(FolderAccess.ReadWrite);
			return moSelected.Count;
		}

		public List<string> GetMessageUids()
		{
			return moSelected.Search(SearchQuery.All).Select(u => u.Id.ToString()).ToList();
		}

		public byte[] GetMessage(string sUid)
		{
			using (MemoryStream oStream = new MemoryStream())
			{
				moSelected.GetMessage(moUid(sUid)).WriteTo(oStream);
				return oStream.ToArray();
			}
		}

		private static UniqueId moUid(string sUid) { return new UniqueId(uint.Parse(sUid)); }

		/// <summary>Marks the message deleted; false when the folder holds no such UID.</summary>
		public bool DeleteMessage(string sUid)
		{
			uint lUid;
			if (!uint.TryParse(sUid, out lUid) || lUid == 0 || !moSelected.Search(SearchQuery.Uids(new[] { new UniqueId(lUid) })).Any()) return false;
			moSelected.AddFlags(new UniqueId(lUid), MessageFlags.Deleted, true);
			return true;
		}

		public void Purge() { moSelected.Expunge(); }

		public void SetFlags(string sUid, bool bSeen, bool bAnswered)
		{
			MessageFlags l = (bSeen ? MessageFlags.Seen : MessageFlags.None) | (bAnswered ? MessageFlags.Answered : MessageFlags.None);
			moSelected.SetFlags(moUid(sUid), l, true);
		}

		/// <summary>Stores the message in the folder; its new UID ("" when the server gives none).</summary>
		public string StoreMessage(string sFolder, byte[] abData, bool bSeen)
		{
			IMailFolder o = moFolder(sFolder);
			o.Open(FolderAccess.ReadWrite);
			UniqueId? lUid;
			using (MemoryStream oStream = new MemoryStream(abData))
				lUid = o.Append(MimeMessage.Load(oStream), bSeen ? MessageFlags.Seen : MessageFlags.None);
			if (moSelected != null && moSelected != o) moSelected.Open(FolderAccess.ReadWrite);
			return lUid.HasValue ? lUid.Value.Id.ToString() : "";
		}

		/// <summary>Moves messages of the selected folder; the new UIDs by old UID.</summary>
		public Dictionary<string, string> MoveMessages(IEnumerable<string> colUids, string sTarget)
		{
			UniqueIdMap oMap = moSelected.MoveTo(colUids.Select(moUid).ToList(), moFolder(sTarget));
			Dictionary<string, string> oRet = new Dictionary<string, string>();
			foreach (KeyValuePair<UniqueId, UniqueId> o in oMap) oRet[o.Key.Id.ToString()] = o.Value.Id.ToString();
			return oRet;
		}

		public void Disconnect() { if (moClient.IsConnected) moClient.Disconnect(true); }

		public void Dispose() { moClient.Dispose(); }
	}
}
