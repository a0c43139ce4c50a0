using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Accounting.Main
{
	public static class Methods
	{
		/// <summary>
		/// The session of the division with this description, period and journal that is still open
		/// for positions (IsFixed as given, 0: not yet fixed); 0 when there is none.
		/// </summary>
		public static int mlGetSessionId(ClientInfo oClientInfo, int lDivisionNr, string sSessionDesc, int nIsFixed, int lBookingPeriod, int lJournalID)
		{
			var oParams = new QueryParams("DivisionNr", lDivisionNr);
			oParams.AddParam("SessionDesc", sSessionDesc);
			oParams.AddParam("IsFixed", nIsFixed);
			oParams.AddParam("BookingPeriod", lBookingPeriod);
			oParams.AddParam("BookingJournalID", lJournalID);
			return DataMethods.glGetDBValuePQ(oClientInfo, "MAX(SessionID)", "tdBookingSessions", "DivisionNr=@DivisionNr AND SessionDesc=@SessionDesc AND IsFixed=@IsFixed" +
				" AND BookingPeriod=@BookingPeriod AND BookingJournalID=@BookingJournalID", oParams, 0);
		}
	}
}
