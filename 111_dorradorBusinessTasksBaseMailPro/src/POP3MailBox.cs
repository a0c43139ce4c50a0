/*
 * Holds a mailbox's message count and total size in bytes, both zero until set.
 */
using System;

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{
  public class POP3MailBox
  {
    public int MessageCount
    {
      get { return iMailBoxMessageCount; }
      set { iMailBoxMessageCount = value; }
    }

    public Int64 SizeBytes
    {
      get { return iMailBoxSize; }
      set { iMailBoxSize = value; }
    }

    private int iMailBoxMessageCount = 0;
    private Int64 iMailBoxSize = 0;
  }
}
