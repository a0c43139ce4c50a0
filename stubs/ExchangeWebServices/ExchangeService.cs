// Stand-in for the Microsoft EWS managed client (Microsoft.Exchange.WebServices): only the members the
// Exchange connector (089) calls. No Exchange server is reached: each mailbox (service URL plus login)
// is kept in memory in this process, or, with the environment variable EWS_MAILBOX_FOLDER set, as a
// file in that folder, read anew when another process changed it and written after each change, so
// that every process that sets it sees the same mailboxes; a save followed by a find, bind or sync
// returns what was saved. A mailbox takes the password of its first login; a later login with
// another password is refused as the server refuses it (401).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization.Formatters.Binary;
using Microsoft.Exchange.WebServices.Autodiscover;

namespace Microsoft.Exchange.WebServices.Autodiscover
{
	public delegate bool AutodiscoverRedirectionUrlValidationCallback(string redirectionUrl);
}

namespace Microsoft.Exchange.WebServices.Data
{
	public enum ExchangeVersion { Exchange2007_SP1, Exchange2010, Exchange2010_SP1, Exchange2010_SP2, Exchange2013, Exchange2013_SP1 }

	[Flags]
	public enum TraceFlags : long { None = 0, All = long.MaxValue }

	public interface ITraceListener
	{
		void Trace(string traceType, string traceMessage);
	}

	public class ExchangeService
	{
		public ExchangeService(ExchangeVersion requestedServerVersion) { RequestedServerVersion = requestedServerVersion; }

		public ExchangeVersion RequestedServerVersion { get; }
		public Uri Url { get; set; }
		public ICredentials Credentials { get; set; }
		public ITraceListener TraceListener { get; set; }
		public TraceFlags TraceFlags { get; set; }
		public bool TraceEnabled { get; set; }

		/// <summary>Autodiscover points at the mail domain's EWS address; the callback must accept it.</summary>
		public void AutodiscoverUrl(string emailAddress, AutodiscoverRedirectionUrlValidationCallback validateRedirectionUrlCallback)
		{
			int lAt = emailAddress == null ? -1 : emailAddress.IndexOf('@');
			if (lAt < 0) throw new ServiceLocalException("The e-mail address has no domain.");
			string sUrl = "https://" + emailAddress.Substring(lAt + 1) + "/EWS/Exchange.asmx";
			if (validateRedirectionUrlCallback != null && !validateRedirectionUrlCallback(sUrl))
				throw new ServiceLocalException("Autodiscover blocked a potentially insecure redirection to " + sUrl);
			Url = new Uri(sUrl);
		}

		internal Mailbox oMailbox
		{
			get
			{
				if (Url == null) throw new ServiceLocalException("The Url property on the ExchangeService object must be set.");
				NetworkCredential oCred = Credentials == null ? null : Credentials.GetCredential(Url, "");
				mTrace("EwsRequest", Url.ToString());
				Mailbox oBox = Mailbox.goGet(Url.ToString().ToLowerInvariant() + "|" + (oCred == null ? "" : oCred.UserName.ToLowerInvariant()));
				string sPassword = oCred == null ? "" : oCred.Password ?? "";
				lock (oBox)
				{
					if (oBox.sPassword == null) { oBox.sPassword = sPassword; oBox.mStore(); }
					else if (oBox.sPassword != sPassword)
						throw new ServiceRequestException("The request failed. The remote server returned an error: (401) Unauthorized.",
							new WebException("The remote server returned an error: (401) Unauthorized.", null, WebExceptionStatus.ProtocolError,
								(HttpWebResponse)System.Runtime.Serialization.FormatterServices.GetUninitializedObject(typeof(UnauthorizedResponse))));
				}
				return oBox;
			}
		}

		private void mTrace(string sType, string sMessage)
		{
			if (TraceEnabled && TraceListener != null) TraceListener.Trace(sType, sMessage);
		}

		public FindItemsResults<Item> FindItems(FolderId parentFolderId, SearchFilter searchFilter, ItemView view)
		{
			Mailbox oBox = oMailbox;
			List<Item> oFound;
			lock (oBox)
				oFound = oBox.goItems(oBox.sFolderKey(parentFolderId)).Where(o => searchFilter == null || searchFilter.bMatches(o)).Select(o => o.oCopy(this)).ToList();
			return new FindItemsResults<Item>(oFound.Skip(view.Offset).Take(view.PageSize).ToList(), oFound.Count);
		}

		public FindItemsResults<Item> FindItems(WellKnownFolderName parentFolderName, SearchFilter searchFilter, ItemView view)
		{
			return FindItems(new FolderId(parentFolderName), searchFilter, view);
		}

		public FindFoldersResults FindFolders(FolderId parentFolderId, FolderView view)
		{
			Mailbox oBox = oMailbox;
			lock (oBox)
				return new FindFoldersResults(oBox.goFolders(oBox.sFolderKey(parentFolderId)).Select(o => o.oCopy(this)).Skip(view.Offset).Take(view.PageSize).ToList());
		}

		public FindFoldersResults FindFolders(WellKnownFolderName parentFolderName, FolderView view)
		{
			return FindFolders(new FolderId(parentFolderName), view);
		}

		/// <summary>Changes of the folder since the state handed in (the store's change number as text).</summary>
		public ChangeCollection<ItemChange> SyncFolderItems(FolderId syncFolderId, PropertySet propertySet, IEnumerable<ItemId> ignoredItemIds, int maxChangesReturned, SyncFolderItemsScope syncScope, string syncState)
		{
			Mailbox oBox = oMailbox;
			long lFrom = string.IsNullOrEmpty(syncState) ? 0 : long.Parse(syncState);
			lock (oBox)
			{
				string sFolder = oBox.sFolderKey(syncFolderId);
				List<ItemChange> oAll = oBox.goItems(sFolder).Where(o => o.lChangeNo > lFrom)
					.Select(o => new ItemChange(o.lCreateNo > lFrom ? ChangeType.Create : ChangeType.Update, o.oCopy(this), o.lChangeNo))
					.Concat(oBox.oDeleted.Where(o => o.sFolder == sFolder && o.lChangeNo > lFrom))
					.OrderBy(o => o.lChangeNo).ToList();
				List<ItemChange> oPage = oAll.Take(maxChangesReturned).ToList();
				return new ChangeCollection<ItemChange>(oPage, oPage.Count == 0 ? lFrom.ToString() : oPage[oPage.Count - 1].lChangeNo.ToString(), oAll.Count > oPage.Count);
			}
		}

		public ChangeCollection<ItemChange> SyncFolderItems(WellKnownFolderName syncFolderId, PropertySet propertySet, IEnumerable<ItemId> ignoredItemIds, int maxChangesReturned, SyncFolderItemsScope syncScope, string syncState)
		{
			return SyncFolderItems(new FolderId(syncFolderId), propertySet, ignoredItemIds, maxChangesReturned, syncScope, syncState);
		}

		public void LoadPropertiesForItems(IEnumerable<Item> items, PropertySet propertySet)
		{
			foreach (Item o in items) o.Load(propertySet);
		}
	}

	/// <summary>One mailbox: its folders, its items and the tombstones of deleted items, numbered by change.</summary>
	[Serializable] internal class Mailbox
	{
		private static readonly Dictionary<string, Mailbox> moBoxes = new Dictionary<string, Mailbox>();
		internal readonly Dictionary<string, Item> oItems = new Dictionary<string, Item>();
		internal readonly List<Folder> oFolders = new List<Folder>();
		internal readonly List<ItemChange> oDeleted = new List<ItemChange>();
		internal long lChangeNo;
		internal string sPassword;
		[NonSerialized] private string msFile;
		[NonSerialized] private byte[] mabStored;

		/// <summary>A new mailbox has the well-known folders below its root.</summary>
		internal Mailbox()
		{
			foreach (WellKnownFolderName e in new[] { WellKnownFolderName.Inbox, WellKnownFolderName.SentItems, WellKnownFolderName.DeletedItems, WellKnownFolderName.Drafts, WellKnownFolderName.Calendar, WellKnownFolderName.Contacts, WellKnownFolderName.Tasks })
				oFolders.Add(new Folder(null) { Id = new FolderId(e.ToString()), DisplayName = e.ToString(), sParent = WellKnownFolderName.MsgFolderRoot.ToString(),
					FolderClass = e == WellKnownFolderName.Contacts ? "IPF.Contact" : e == WellKnownFolderName.Tasks ? "IPF.Task" : "IPF.Note" });
			oFolders[4] = new CalendarFolder(null) { Id = new FolderId("Calendar"), DisplayName = "Calendar", sParent = WellKnownFolderName.MsgFolderRoot.ToString() };
		}

		internal static Mailbox goGet(string sKey)
		{
			lock (moBoxes)
			{
				Mailbox o;
				if (!moBoxes.TryGetValue(sKey, out o)) moBoxes[sKey] = o = new Mailbox();
				string sFolder = Environment.GetEnvironmentVariable("EWS_MAILBOX_FOLDER");
				if (string.IsNullOrEmpty(sFolder)) return o;
				string sFile = Path.Combine(Directory.CreateDirectory(sFolder).FullName, Uri.EscapeDataString(sKey));
				byte[] ab = File.Exists(sFile) ? File.ReadAllBytes(sFile) : null;
				if (ab != null && (o.mabStored == null || !ab.SequenceEqual(o.mabStored)))
					using (var oStream = new MemoryStream(ab)) moBoxes[sKey] = o = (Mailbox)new BinaryFormatter().Deserialize(oStream);
				o.msFile = sFile;
				o.mabStored = ab ?? o.mabStored;
				return o;
			}
		}

		/// <summary>Writes the mailbox to its file (kept in a folder only), replaced at once for a reader in another process.</summary>
		internal void mStore()
		{
			if (msFile == null) return;
			using (var oStream = new MemoryStream()) { new BinaryFormatter().Serialize(oStream, this); mabStored = oStream.ToArray(); }
			string sNew = msFile + "." + Guid.NewGuid().ToString("N");
			File.WriteAllBytes(sNew, mabStored);
			if (File.Exists(msFile)) File.Replace(sNew, msFile, null); else File.Move(sNew, msFile);
		}

		internal string sFolderKey(FolderId oFolderId)
		{
			return oFolderId.UniqueId ?? oFolderId.FolderName.ToString();
		}

		internal IEnumerable<Item> goItems(string sFolder) { return oItems.Values.Where(o => o.sFolder == sFolder); }

		internal IEnumerable<Folder> goFolders(string sParent) { return oFolders.Where(o => o.sParent == sParent); }
	}

	public class ServiceLocalException : Exception
	{
		public ServiceLocalException(string message) : base(message) { }
	}

	public class ServiceRequestException : Exception
	{
		public ServiceRequestException(string message) : base(message) { }
		public ServiceRequestException(string message, Exception innerException) : base(message, innerException) { }
	}

	/// <summary>The server's answer to a refused login, as the refusal's WebException carries it (made without a connection).</summary>
	internal class UnauthorizedResponse : HttpWebResponse
	{
#pragma warning disable 618
		private UnauthorizedResponse(System.Runtime.Serialization.SerializationInfo oInfo, System.Runtime.Serialization.StreamingContext oContext) : base(oInfo, oContext) { }
#pragma warning restore 618
		public override HttpStatusCode StatusCode => HttpStatusCode.Unauthorized;
	}

	public class ServiceResponseException : Exception
	{
		public ServiceResponseException(string message) : base(message) { }
	}
}
