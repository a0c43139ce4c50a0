/*
 * Stores the text of the server's login, last, logout and error replies as settable strings. Each
 * starts empty rather than null, so readers need no null check.
 */
namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{
  public class POP3MailServer
  {
    public string LoginMessage
    {
      get { return sLoginMessage; }
      set { sLoginMessage = value; }
    }

    public string LastMessage
    {
      get { return sLastMessage; }
      set { sLastMessage = value; }
    }

    public string LogoutMessage
    {
      get { return sLogoutMessage; }
      set { sLogoutMessage = value; }
    }

    public string ErrorMessage
    {
      get { return sErrorMessage; }
      set { sErrorMessage = value; }
    }

    private string sLastMessage = "";
    private string sLoginMessage = "";
    private string sLogoutMessage = "";
    private string sErrorMessage = "";
  }
}
