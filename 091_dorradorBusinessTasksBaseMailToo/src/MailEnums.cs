namespace dorrador.BusinessTasks.Base.MailTools
{
	/// <summary>
	/// How often a mail rule's auto-reply goes to the same sender (tdMailRuleActions.ActionProp).
	/// </summary>
	public enum enumMailRuleAutoAnswerInterval
	{
		AlwaysSend = 0,
		SendOnce = 1,
		SendOnceEveryWeek = 2,
		SendOnceEveryMonth = 3,
		SendOnceADay = 4
	}

	/// <summary>
	/// tdAddresses/tdContacts.NewsletterRegistrationState (0 and 1 receive newsletters).
	/// </summary>
	public enum enumNewsletterRegistrationState
	{
		statOptInRegistered = 1,
		statUsrUnregistered = 2
	}
}
