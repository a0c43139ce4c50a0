// Stand-in for the Microsoft EWS managed client (Microsoft.Exchange.WebServices): items, folders, ids,
// filters and views as the Exchange connector (089) calls them, kept in the service's local mailbox.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Microsoft.Exchange.WebServices.Data
{
	public enum WellKnownFolderName { Calendar, Contacts, Tasks, Inbox, SentItems, DeletedItems, Drafts, MsgFolderRoot, PublicFoldersRoot, Root }
	public enum ConflictResolutionMode { NeverOverwrite, AutoResolve, AlwaysOverwrite }
	public enum DeleteMode { HardDelete, SoftDelete, MoveToDeletedItems }
	public enum SendCancellationsMode { SendToNone, SendOnlyToAll, SendToAllAndSaveCopy }
	public enum SendInvitationsMode { SendToNone, SendOnlyToAll, SendToAllAndSaveCopy }
	public enum SendInvitationsOrCancellationsMode { SendToNone, SendOnlyToAll, SendOnlyToChanged, SendToAllAndSaveCopy, SendToChangedAndSaveCopy }
	public enum AffectedTaskOccurrence { AllOccurrences, SpecifiedOccurrenceOnly }
	public enum ChangeType { Create, Update, Delete, ReadFlagChange }
	public enum SyncFolderItemsScope { NormalItems, NormalAndAssociatedItems }
	public enum BasePropertySet { IdOnly, FirstClassProperties }
	public enum BodyType { HTML, Text }
	public enum MapiPropertyType { String, Integer, Boolean, SystemTime }
	public enum Importance { Low, Normal, High }
	public enum Sensitivity { Normal, Personal, Private, Confidential }
	public enum FolderTraversal { Shallow, Deep, SoftDeleted }

	[Serializable] public class ServiceId
	{
		public string UniqueId { get; protected set; }
		public override string ToString() { return UniqueId; }
	}

	[Serializable] public class ItemId : ServiceId
	{
		public ItemId(string uniqueId) { UniqueId = uniqueId; }
	}

	[Serializable] public class FolderId : ServiceId
	{
		public FolderId(string uniqueId) { if (string.IsNullOrEmpty(uniqueId)) throw new ArgumentException("uniqueId"); UniqueId = uniqueId; }
		public FolderId(WellKnownFolderName folderName) { FolderName = folderName; }
		public WellKnownFolderName? FolderName { get; }
		public static implicit operator FolderId(WellKnownFolderName folderName) { return new FolderId(folderName); }
		public override string ToString() { return UniqueId ?? FolderName.ToString(); }
	}

	/// <summary>A property by name: the name of the item class's member that holds it.</summary>
	public abstract class PropertyDefinitionBase
	{
		internal string sName;
	}

	public class PropertyDefinition : PropertyDefinitionBase
	{
		internal PropertyDefinition(string sName) { this.sName = sName; }
	}

	public class ExtendedPropertyDefinition : PropertyDefinitionBase
	{
		/// <summary>
		/// The MAPI type is ignored, so a property is keyed by its tag alone, and two definitions
		/// with one tag but different types share one value.
		/// </summary>
		public ExtendedPropertyDefinition(int tag, MapiPropertyType mapiType) { sName = "0x" + tag.ToString("X4"); }
	}

	public class ItemSchema
	{
		public static readonly PropertyDefinition Id = new PropertyDefinition("Id");
		public static readonly PropertyDefinition Subject = new PropertyDefinition("Subject");
		public static readonly PropertyDefinition TextBody = new PropertyDefinition("TextBody");
		public static readonly PropertyDefinition DateTimeCreated = new PropertyDefinition("DateTimeCreated");
		public static readonly PropertyDefinition LastModifiedTime = new PropertyDefinition("LastModifiedTime");
	}

	public class ContactSchema : ItemSchema
	{
		public static readonly PropertyDefinition Birthday = new PropertyDefinition("Birthday");
	}

	public class AppointmentSchema : ItemSchema
	{
		public static readonly PropertyDefinition Start = new PropertyDefinition("Start");
		public static readonly PropertyDefinition End = new PropertyDefinition("End");
	}

	public class FolderSchema
	{
		public static readonly PropertyDefinition FolderClass = new PropertyDefinition("FolderClass");
		public static readonly PropertyDefinition DisplayName = new PropertyDefinition("DisplayName");
	}

	public class PropertySet : List<PropertyDefinitionBase>
	{
		public static readonly PropertySet IdOnly = new PropertySet(BasePropertySet.IdOnly);
		public static readonly PropertySet FirstClassProperties = new PropertySet(BasePropertySet.FirstClassProperties);
		public PropertySet(BasePropertySet basePropertySet, params PropertyDefinitionBase[] additionalProperties) : base(additionalProperties) { BasePropertySet = basePropertySet; }
		public PropertySet(params PropertyDefinitionBase[] additionalProperties) : this(BasePropertySet.IdOnly, additionalProperties) { }
		public BasePropertySet BasePropertySet { get; set; }
	}

	public abstract class SearchFilter
	{
		internal abstract bool bMatches(Item oItem);

		public class IsEqualTo : SearchFilter
		{
			private readonly PropertyDefinitionBase moProperty;
			private readonly object moValue;
			public IsEqualTo(PropertyDefinitionBase propertyDefinition, object value) { moProperty = propertyDefinition; moValue = value; }
			internal override bool bMatches(Item oItem)
			{
				object o = oItem.oGetValue(moProperty.sName);
				if (o is ServiceId) o = ((ServiceId)o).UniqueId;
				return Equals(o, moValue) || (o != null && moValue != null && o.ToString() == moValue.ToString());
			}
		}
	}

	public abstract class PagedView
	{
		protected PagedView(int pageSize) { PageSize = pageSize; }
		public int PageSize { get; set; }
		public int Offset { get; set; }
		/// <summary>
		/// Not applied in this stub: found items carry every stored property, whereas EWS FindItems
		/// leaves some out until a Load, such as the body.
		/// </summary>
		public PropertySet PropertySet { get; set; }
	}

	public class ItemView : PagedView { public ItemView(int pageSize) : base(pageSize) { } }
	public class FolderView : PagedView
	{
		public FolderView(int pageSize) : base(pageSize) { }
		/// <summary>
		/// Not read in this stub, where FindFolders lists direct children only, whereas a Deep
		/// traversal in EWS returns all descendants.
		/// </summary>
		public FolderTraversal Traversal { get; set; }
	}

	public class FindItemsResults<TItem> : IEnumerable<TItem> where TItem : Item
	{
		internal FindItemsResults(List<TItem> oItems, int lTotal) { Items = oItems.AsReadOnly(); TotalCount = lTotal; }
		public int TotalCount { get; }
		public System.Collections.ObjectModel.ReadOnlyCollection<TItem> Items { get; }
		public IEnumerator<TItem> GetEnumerator() { return Items.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class FindFoldersResults : IEnumerable<Folder>
	{
		internal FindFoldersResults(List<Folder> oFolders) { Folders = oFolders.AsReadOnly(); }
		public System.Collections.ObjectModel.ReadOnlyCollection<Folder> Folders { get; }
		/// <summary>
		/// Counts only the folders in this page, unlike EWS, where TotalCount gives all matches
		/// whatever the offset and page size.
		/// </summary>
		public int TotalCount { get { return Folders.Count; } }
		public IEnumerator<Folder> GetEnumerator() { return Folders.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	[Serializable] public class ItemChange
	{
		internal readonly long lChangeNo;
		internal string sFolder;
		internal ItemChange(ChangeType eType, Item oItem, long lChangeNo) { ChangeType = eType; Item = oItem; ItemId = oItem.Id; this.lChangeNo = lChangeNo; }
		internal ItemChange(ChangeType eType, ItemId oId, long lChangeNo) { ChangeType = eType; ItemId = oId; this.lChangeNo = lChangeNo; }
		public ChangeType ChangeType { get; }
		public Item Item { get; }
		public ItemId ItemId { get; }
	}

	public class ChangeCollection<TChange> : IEnumerable<TChange>
	{
		private readonly List<TChange> moChanges;
		internal ChangeCollection(List<TChange> oChanges, string sSyncState, bool bMore) { moChanges = oChanges; SyncState = sSyncState; MoreChangesAvailable = bMore; }
		public int Count { get { return moChanges.Count; } }
		public TChange this[int index] { get { return moChanges[index]; } }
		public string SyncState { get; }
		public bool MoreChangesAvailable { get; }
		public IEnumerator<TChange> GetEnumerator() { return moChanges.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	[Serializable] public class MessageBody
	{
		public MessageBody() { }
		public MessageBody(BodyType bodyType, string text) { BodyType = bodyType; Text = text; }
		public BodyType BodyType { get; set; }
		public string Text { get; set; }
		public static implicit operator string(MessageBody messageBody) { return messageBody == null ? null : messageBody.Text; }
		public static implicit operator MessageBody(string textBody) { return new MessageBody(BodyType.HTML, textBody); }
		public override string ToString() { return Text ?? ""; }
	}

	[Serializable] public class TextBody : MessageBody
	{
		public TextBody(string text) : base(BodyType.Text, text) { }
	}

	/// <summary>An item of the mailbox. The store keeps copies; Load reads the stored copy back.</summary>
	[Serializable] public abstract class Item
	{
		internal long lCreateNo, lChangeNo;
		internal string sFolder;
		private Dictionary<string, object> moExtended = new Dictionary<string, object>();

		protected Item(ExchangeService service) { Service = service; }

		[field: NonSerialized] public ExchangeService Service { get; private set; }
		public ItemId Id { get; private set; }
		public FolderId ParentFolderId { get { return sFolder == null ? null : new FolderId(sFolder); } }
		public string Subject { get; set; }
		public MessageBody Body { get; set; }
		/// <summary>
		/// Derived here by stripping tags from Body, so "&lt;b&gt;Hi&lt;/b&gt;" gives "Hi", while
		/// in EWS the server supplies the text form, and only when it is requested.
		/// </summary>
		public TextBody TextBody { get { return Body == null ? null : Body.BodyType == BodyType.Text ? new TextBody(Body.Text) : new TextBody(System.Text.RegularExpressions.Regex.Replace(Body.Text ?? "", "<[^>]*>", "")); } }
		public DateTime DateTimeCreated { get; private set; }
		public DateTime LastModifiedTime { get; private set; }
		public Importance Importance { get; set; } = Importance.Normal;
		public Sensitivity Sensitivity { get; set; }
		public bool IsReminderSet { get; set; }
		public DateTime ReminderDueBy { get; set; }
		public bool IsNew { get { return Id == null; } }

		internal object oGetValue(string sName)
		{
			if (moExtended.ContainsKey(sName)) return moExtended[sName];
			PropertyInfo oProp = GetType().GetProperty(sName);
			return oProp == null ? null : oProp.GetValue(this, null);
		}

		public void SetExtendedProperty(ExtendedPropertyDefinition extendedPropertyDefinition, object value) { moExtended[extendedPropertyDefinition.sName] = value; }

		public bool TryGetProperty<T>(PropertyDefinitionBase propertyDefinition, out T value)
		{
			object o = oGetValue(propertyDefinition.sName);
			if (o is T) { value = (T)o; return true; }
			value = default(T);
			return false;
		}

		internal Item oCopy(ExchangeService oService)
		{
			Item o = (Item)MemberwiseClone();
			o.Service = oService;
			o.moExtended = new Dictionary<string, object>(moExtended);
			if (Body != null) o.Body = new MessageBody(Body.BodyType, Body.Text);
			o.mCopyParts();
			return o;
		}

		/// <summary>Gives the copy its own collections.</summary>
		protected virtual void mCopyParts() { }

		public void Load() { Load(PropertySet.FirstClassProperties); }

		/// <summary>
		/// The property set is ignored here, unlike EWS, which loads only the properties it names.
		/// Every field is copied from the stored item, which overwrites any unsaved local change.
		/// </summary>
		public void Load(PropertySet propertySet)
		{
			Mailbox oBox = Service.oMailbox;
			Item oStored;
			lock (oBox)
				if (Id == null || !oBox.oItems.TryGetValue(Id.UniqueId, out oStored)) throw new ServiceResponseException("The specified object was not found in the store.");
				else oStored = oStored.oCopy(Service);
			foreach (FieldInfo oField in mFields(GetType())) oField.SetValue(this, oField.GetValue(oStored));
		}

		private static IEnumerable<FieldInfo> mFields(Type oType)
		{
			for (; oType != typeof(object); oType = oType.BaseType)
				foreach (FieldInfo o in oType.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly)) yield return o;
		}

		public void Save(FolderId parentFolderId)
		{
			Mailbox oBox = Service.oMailbox;
			lock (oBox)
			{
				if (Id != null) throw new ServiceLocalException("This operation can't be performed because this service object already has an ID.");
				Id = new ItemId(Convert.ToBase64String(Guid.NewGuid().ToByteArray()));
				sFolder = oBox.sFolderKey(parentFolderId);
				DateTimeCreated = DateTime.Now;
				lCreateNo = oBox.lChangeNo + 1;
				mStore(oBox);
			}
		}

		public void Save(WellKnownFolderName parentFolderName) { Save(new FolderId(parentFolderName)); }

		/// <summary>Saves an appointment; no invitations are sent from the local store.</summary>
		public void Save(FolderId parentFolderId, SendInvitationsMode sendInvitationsMode) { Save(parentFolderId); }

		public void Save() { Save(new FolderId(mDefaultFolder())); }

		protected virtual WellKnownFolderName mDefaultFolder() { return WellKnownFolderName.Inbox; }

		/// <summary>
		/// The conflict mode is ignored and items carry no change key, so the whole item overwrites
		/// the stored copy and the last writer wins, even over newer values it never loaded. EWS
		/// sends only changed properties and checks the change key.
		/// </summary>
		public void Update(ConflictResolutionMode conflictResolutionMode)
		{
			Mailbox oBox = Service.oMailbox;
			lock (oBox)
			{
				if (Id == null || !oBox.oItems.ContainsKey(Id.UniqueId)) throw new ServiceResponseException("The specified object was not found in the store.");
				mStore(oBox);
			}
		}

		public void Update(ConflictResolutionMode conflictResolutionMode, SendInvitationsOrCancellationsMode sendInvitationsOrCancellationsMode) { Update(conflictResolutionMode); }

		private void mStore(Mailbox oBox)
		{
			LastModifiedTime = DateTime.Now;
			lChangeNo = ++oBox.lChangeNo;
			oBox.oItems[Id.UniqueId] = oCopy(null);
			oBox.mStore();
		}

		/// <summary>Moves the item to the folder: it gets a new id there, the old one reads as deleted.</summary>
		public Item Move(FolderId destinationFolderId)
		{
			Item oNew = Copy(destinationFolderId);
			Delete(DeleteMode.HardDelete);
			return oNew;
		}

		public Item Copy(FolderId destinationFolderId)
		{
			Item oNew = oCopy(Service);
			oNew.Id = null;
			oNew.Save(destinationFolderId);
			return oNew;
		}

		public void Delete(DeleteMode deleteMode)
		{
			if (deleteMode == DeleteMode.MoveToDeletedItems) { Move(WellKnownFolderName.DeletedItems); return; }
			Mailbox oBox = Service.oMailbox;
			lock (oBox)
			{
				Item oStored;
				if (Id == null || !oBox.oItems.TryGetValue(Id.UniqueId, out oStored)) throw new ServiceResponseException("The specified object was not found in the store.");
				oBox.oItems.Remove(Id.UniqueId);
				oBox.oDeleted.Add(new ItemChange(ChangeType.Delete, Id, ++oBox.lChangeNo) { sFolder = oStored.sFolder });
				oBox.mStore();
			}
		}
	}

	[Serializable] public class Folder
	{
		internal string sParent;
		public Folder(ExchangeService service) { Service = service; }
		[field: NonSerialized] public ExchangeService Service { get; private set; }
		public FolderId Id { get; internal set; }
		public string DisplayName { get; set; }
		public string FolderClass { get; set; }
		public int TotalCount { get; internal set; }
		public int ChildFolderCount { get; internal set; }

		public static Folder Bind(ExchangeService service, FolderId id)
		{
			Mailbox oBox = service.oMailbox;
			lock (oBox)
			{
				Folder o = oBox.oFolders.FirstOrDefault(x => x.Id.UniqueId == oBox.sFolderKey(id));
				if (o == null) throw new ServiceResponseException("The specified folder could not be found in the store.");
				return o.oCopy(service);
			}
		}

		/// <summary>
		/// No name check is made here, so two folders of one name may sit under one parent, where
		/// Exchange refuses the second.
		/// </summary>
		public void Save(FolderId parentFolderId)
		{
			Mailbox oBox = Service.oMailbox;
			lock (oBox)
			{
				Id = new FolderId(Convert.ToBase64String(Guid.NewGuid().ToByteArray()));
				sParent = oBox.sFolderKey(parentFolderId);
				oBox.oFolders.Add(oCopy(null));
				oBox.mStore();
			}
		}

		/// <summary>Stores the folder's name.</summary>
		public void Update()
		{
			Mailbox oBox = Service.oMailbox;
			lock (oBox) { oBox.oFolders.First(x => x.Id.UniqueId == Id.UniqueId).DisplayName = DisplayName; oBox.mStore(); }
		}

		/// <summary>Deletes the folder with its items and subfolders.</summary>
		public void Delete(DeleteMode deleteMode)
		{
			// Even with MoveToDeletedItems the folder is removed here rather than moved to Deleted
			// Items as in EWS, and its items are always hard-deleted.
			Mailbox oBox = Service.oMailbox;
			lock (oBox)
			{
				foreach (Folder o in oBox.goFolders(Id.UniqueId).ToList()) o.oCopy(Service).Delete(deleteMode);
				foreach (Item o in oBox.goItems(Id.UniqueId).ToList()) o.oCopy(Service).Delete(DeleteMode.HardDelete);
				oBox.oFolders.RemoveAll(x => x.Id.UniqueId == Id.UniqueId);
				oBox.mStore();
			}
		}

		internal Folder oCopy(ExchangeService oService)
		{
			Folder o = (Folder)MemberwiseClone();
			o.Service = oService;
			if (oService != null)
			{
				Mailbox oBox = oService.oMailbox;
				o.TotalCount = oBox.goItems(Id.UniqueId).Count();
				o.ChildFolderCount = oBox.goFolders(Id.UniqueId).Count();
			}
			return o;
		}
	}

	/// <summary>A mail: its MIME content as sent or stored, and whether it has been read.</summary>
	[Serializable] public class EmailMessage : Item
	{
		public EmailMessage(ExchangeService service) : base(service) { }
		public EmailAddress From { get; set; }
		public List<EmailAddress> ToRecipients { get; private set; } = new List<EmailAddress>();
		public bool IsRead { get; set; }
		public MimeContent MimeContent { get; set; }
		protected override WellKnownFolderName mDefaultFolder() { return WellKnownFolderName.Drafts; }
		protected override void mCopyParts() { ToRecipients = new List<EmailAddress>(ToRecipients); }

		/// <summary>Sends the mail (no transport here) and keeps it in the given folder.</summary>
		public void SendAndSaveCopy(FolderId savedCopyDestinationFolderId) { Save(savedCopyDestinationFolderId); }

		public void SendAndSaveCopy() { SendAndSaveCopy(WellKnownFolderName.SentItems); }
	}

	[Serializable] public class MimeContent
	{
		public MimeContent(string characterSet, byte[] content) { CharacterSet = characterSet; Content = content; }
		public string CharacterSet { get; set; }
		public byte[] Content { get; set; }
	}

	[Serializable] public class CalendarFolder : Folder
	{
		public CalendarFolder(ExchangeService service) : base(service) { FolderClass = "IPF.Appointment"; }
	}
}
