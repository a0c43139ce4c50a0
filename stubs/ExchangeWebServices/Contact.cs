// Stand-in for the Microsoft EWS managed client (Microsoft.Exchange.WebServices): contacts, appointments
// and tasks with the properties the Exchange connector (089) reads and writes.
using System;
using System.Collections.Generic;

namespace Microsoft.Exchange.WebServices.Data
{
	public enum PhoneNumberKey { BusinessPhone, BusinessPhone2, BusinessFax, HomePhone, HomePhone2, HomeFax, MobilePhone, OtherFax, OtherTelephone }
	public enum EmailAddressKey { EmailAddress1, EmailAddress2, EmailAddress3 }
	public enum PhysicalAddressKey { Business, Home, Other }
	public enum FileAsMapping { None, DisplayName, LastCommaFirst, FirstSpaceLast, Company, LastCommaFirstCompany, CompanyLastFirst, LastFirst, LastFirstCompany, CompanyLastCommaFirst, LastFirstSuffix, LastSpaceFirstCompany, CompanyLastSpaceFirst, LastSpaceFirst }

	[Serializable] public class EmailAddress
	{
		public EmailAddress(string smtpAddress) { Address = smtpAddress; }
		public string Address { get; set; }
		public string Name { get; set; }
		public override string ToString() { return Address; }
	}

	[Serializable] public class PhysicalAddressEntry
	{
		public string Street { get; set; }
		public string City { get; set; }
		public string State { get; set; }
		public string CountryOrRegion { get; set; }
		public string PostalCode { get; set; }
	}

	public class CompleteName
	{
		public string Title { get; internal set; }
		public string GivenName { get; internal set; }
		public string Surname { get; internal set; }
		public string FullName { get; internal set; }
	}

	/// <summary>Entries by key; setting null removes the entry.</summary>
	[Serializable] public class DictionaryProperty<TKey, TEntry>
	{
		internal Dictionary<TKey, TEntry> oEntries = new Dictionary<TKey, TEntry>();

		public TEntry this[TKey key]
		{
			get { return oEntries[key]; }
			set { if (value == null) oEntries.Remove(key); else oEntries[key] = value; }
		}

		public bool Contains(TKey key) { return oEntries.ContainsKey(key); }

		public bool TryGetValue(TKey key, out TEntry entry) { return oEntries.TryGetValue(key, out entry); }

		internal void mCopy() { oEntries = new Dictionary<TKey, TEntry>(oEntries); }
	}

	[Serializable] public class PhoneNumberDictionary : DictionaryProperty<PhoneNumberKey, string> { }
	[Serializable] public class EmailAddressDictionary : DictionaryProperty<EmailAddressKey, EmailAddress> { }
	[Serializable] public class PhysicalAddressDictionary : DictionaryProperty<PhysicalAddressKey, PhysicalAddressEntry> { }

	[Serializable] public class Contact : Item
	{
		public Contact(ExchangeService service) : base(service) { }

		public string DisplayName { get; set; }
		public string GivenName { get; set; }
		public string Surname { get; set; }
		public string CompanyName { get; set; }
		public string JobTitle { get; set; }
		public string Department { get; set; }
		public string BusinessHomePage { get; set; }
		public DateTime? Birthday { get; set; }
		public FileAsMapping FileAsMapping { get; set; }
		public PhoneNumberDictionary PhoneNumbers { get; private set; } = new PhoneNumberDictionary();
		public EmailAddressDictionary EmailAddresses { get; private set; } = new EmailAddressDictionary();
		public PhysicalAddressDictionary PhysicalAddresses { get; private set; } = new PhysicalAddressDictionary();

		/// <summary>The name as the server composes it from the parts saved.</summary>
		public CompleteName CompleteName
		{
			// Composed on each read from the properties as they stand, saved or not, while in EWS
			// the server fills it in. For FullName, GivenName null and Surname "Lee" give "Lee",
			// and when both are empty it falls back to DisplayName.
			get
			{
				object oTitle;
				TryGetProperty(new ExtendedPropertyDefinition(0x3A45, MapiPropertyType.String), out oTitle);
				return new CompleteName { Title = oTitle as string, GivenName = GivenName, Surname = Surname, FullName = ((GivenName + " " + Surname).Trim().Length > 0 ? (GivenName + " " + Surname).Trim() : DisplayName) };
			}
		}

		protected override WellKnownFolderName mDefaultFolder() { return WellKnownFolderName.Contacts; }

		protected override void mCopyParts()
		{
			PhoneNumbers = new PhoneNumberDictionary { oEntries = new Dictionary<PhoneNumberKey, string>(PhoneNumbers.oEntries) };
			EmailAddresses = new EmailAddressDictionary { oEntries = new Dictionary<EmailAddressKey, EmailAddress>(EmailAddresses.oEntries) };
			PhysicalAddresses = new PhysicalAddressDictionary { oEntries = new Dictionary<PhysicalAddressKey, PhysicalAddressEntry>(PhysicalAddresses.oEntries) };
		}
	}
}
