/*
 * Holds one downloaded message: its unique ID, size, raw header and content bytes with ASCII
 * string views, its dates and subject, and a lookup of whether it is already in a prefetched set.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Text;

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{
  public class POP3Mail
  {
    public string sMessageID
    {
      get { return msMessageID; }
      set { msMessageID = value; }
    }

    public Int64 lSizeBytes
    {
      get { return mlMessageSize; }
      set { mlMessageSize = value; }
    }

    public byte[] abMessageHeader
    {
      get { return mabMessageHeader; }
      set { mabMessageHeader = value; }
    }

    /// <summary>
    /// ASCII decoding turns each byte above 127 into '?'; a null array gives an empty string.
    /// </summary>
    public string sMessageHeader
    {
      get { if (mabMessageHeader != null) return Encoding.ASCII.GetString(mabMessageHeader); else return string.Empty; }
    }

    public byte[] abMessageContent
    {
      get { return mabMessageContent; }
      set { mabMessageContent = value; }
    }

    public string sMessageContent
    {
      get { if (abMessageContent != null) return Encoding.ASCII.GetString(mabMessageContent); else return string.Empty; }
    }

    /// <summary>
    /// The lookup key is msMessageID.gsLeft(800) followed by the date's ToString(). The date is the
    /// received date, or the mail date when the received date is DateTime.MinValue. The prefetched
    /// keys must be built the same way under the same culture. An empty ID returns false.
    /// </summary>
    public bool bCheckExists(ClientInfo oClientInfo, Int32 lFolderID, Dictionary<string, Int32> oPrefetchedMails)
    {
      DateTime dtMailDate = this.dtReceivedDate;
      if (dtMailDate == DateTime.MinValue) dtMailDate = this.dtMailDate;
      Int32 lMailID = 0;
      if (!string.IsNullOrEmpty(msMessageID) && oPrefetchedMails.TryGetValue(msMessageID.gsLeft(800) + dtMailDate.ToString(), out lMailID))
      {
        return true;
      }
      QueryParams oParams = new QueryParams();
      return false;
    }

    #region Private fields
    string msMessageID = "";
    Int64 mlMessageSize = 0;
    byte[] mabMessageHeader;
    byte[] mabMessageContent;
    public DateTime dtMailDate;
    public DateTime dtReceivedDate;
    public string sSubject;
    #endregion
  }
}
