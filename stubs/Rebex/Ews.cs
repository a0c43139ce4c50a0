// Stand-in for Rebex's EWS folder types (Rebex.Net.EwsFolderId, EwsFolderInfo): only what the EWS mail
// provider (035) names. The mailbox work itself is done by 035's EwsHandler.
namespace Rebex.Net
{
	/// <summary>A folder of the mailbox by its server id, or a well-known folder by name.</summary>
	public class EwsFolderId
	{
		public static readonly EwsFolderId Inbox = new EwsFolderId("Inbox");

		public EwsFolderId(string id) { Id = id; }

		public string Id { get; }

		public static explicit operator EwsFolderId(string id) { return new EwsFolderId(id); }

		public override string ToString() { return Id; }
	}

	public class EwsFolderInfo
	{
		public EwsFolderInfo(EwsFolderId id, string name, int itemsTotal) { Id = id; Name = name; ItemsTotal = itemsTotal; }
		public EwsFolderId Id { get; }
		public string Name { get; }
		public int ItemsTotal { get; }
	}
}
