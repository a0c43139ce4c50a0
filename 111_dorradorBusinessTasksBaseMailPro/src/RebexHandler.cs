/*
 * Talks to a POP3 server through one Rebex Pop3 client and carries out the Pop3Transfer handler
 * operations on it. The constructor opens the connection from the folder's Server, Port and UseSSL
 * properties. gbLogin then authenticates and records the message count and mailbox size. The fetch
 * and delete methods address messages by sequence number on that same session, and Logout disposes
 * the client, so the handler cannot be used after it.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using Rebex.Net;
using System.IO;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using DT = dorrador.Sys.Tools.DataTypeFunctions;
using GP = dorrador.Sys.Main.GeneralProperties;
using dorrador.Sys.Email;

#endregion

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{
  class RebexHandler : Pop3Transfer.Handler
  {
    ClientInfo moClientInfo = null;
    Rebex.Net.Pop3 moPop3 = null;
    DynamicObject moFolderInfo;
    private Pop3MessageCollection mList;
    /// <summary>
    /// When set, login failures are also written to the system event log with their full exception
    /// text.
    /// </summary>
    bool mbLogInfo = false;

    private Pop3MessageCollection Messages
    {
      get
      {
        if (mList == null)
        {
          // Fetched from the server on first access and then cached, so later reads reuse the same
          // list.
          mList = moPop3.GetMessageList(Pop3ListFields.SequenceNumber | Pop3ListFields.UniqueId | Pop3ListFields.Size);
        }
        return mList;
      }
    }

    public RebexHandler(ClientInfo oClientInfo, DynamicObject oFolderInfo)
    {
      moPop3 = new Rebex.Net.Pop3();
      moClientInfo = oClientInfo;
      moFolderInfo = oFolderInfo;

      string sServer = oFolderInfo.get_sProp("Server", "");
      int iPort = oFolderInfo.get_lProp("Port");
      bool bUseSSL = oFolderInfo.get_bProp("UseSSL");
      mbLogInfo = oFolderInfo.get_bProp("LogInfo");

      if (bUseSSL)
      {
        if ((DT.gbCBool(Settings.gsGetSetting(oClientInfo, "POP3_UseTls12")) || GP.gbGetGeneralProperty(oClientInfo, "POP3_UseTls12")))
        {
          // This assignment changes the process-wide default for System.Net connections, not just
          // this one.
          System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 | System.Net.SecurityProtocolType.Tls13;
        }
        try
        {
          // Implicit TLS is tried first; any failure retries on the same port with explicit TLS.
          LoginMessage = moPop3.Connect(sServer, iPort, SslMode.Implicit);
        }
        catch (Exception)
        {
          LoginMessage = moPop3.Connect(sServer, iPort, SslMode.Explicit);
        }
      }
      else
      {
        try
        {
          LoginMessage = moPop3.Connect(sServer, iPort);
        }
        catch (Exception)
        {
          // The retry leaves out the port, so the client's default port is used.
          LoginMessage = moPop3.Connect(sServer);
        }
      }
    }
    public override bool gbLogin(string User, string Password, string sClientId)
    {
      Pop3Authentication oAuth;
      // Codes other than 1, 2 and 9 fall back to clear-text login.
      switch (moFolderInfo.get_lProp("AuthMethod", 0))
      {
        case 1: oAuth = Pop3Authentication.Apop; break;
        case 2: oAuth = Pop3Authentication.CramMD5; break;
        case 9: oAuth = Pop3Authentication.OAuth2; break;
        default: oAuth = Pop3Authentication.Clear; break;
      }

      try
      {
        string sToken = null;
        if (oAuth == Pop3Authentication.OAuth2)
        {
          string sServer = moFolderInfo.get_sProp("Server", "").ToLower();
          // A token is only looked up for these host suffixes, so "pop.gmail.com" matches but a
          // bare "gmail.com" does not.
          if (sServer.EndsWith(".gmail.com") || sServer.EndsWith(".office365.com"))
          {
            TokenService oToken = new TokenService(moClientInfo, moFolderInfo);
            sToken = oToken.gsGetToken();
            // For Office 365 only, an empty result from the token service falls back to an
            // application token with the POP scope.
            if (string.IsNullOrEmpty(sToken) && sServer.EndsWith(".office365.com"))
            {
              sToken = EmailClient.gsGetTokenForApplication(moClientInfo, moFolderInfo.get_lProp("FolderID"),
                sClientId, User, Password, new string[] { "https://outlook.office365.com/POP.AccessAsUser.All" });
            }
          }
          moPop3.Login(sToken, Pop3Authentication.OAuth2);
        }
        else
        {
          moPop3.Login(User, Password, oAuth);
        }
        MessageCount = moPop3.GetMessageCount();
        MailboxSize = moPop3.GetMailboxSize();
      }
      catch (Exception e)
      {
        // Failures are reported through ErrorMessage and the false result rather than thrown.
        ErrorMessage = e.Message;
        if (mbLogInfo)
          moClientInfo.LogSysEvent(e.ToString(), wfEnumEventLogEntryTypes.Error);
        return false;
      }
      return true;
    }
    public override void Logout()
    {
      try
      {
        if (moPop3.IsConnected)
          LogoutMessage = moPop3.Disconnect();
      }
      catch (Exception e)
      {
        LogoutMessage = e.Message;
      }
      // Dispose runs even when the disconnect throws, because that exception is caught above.
      moPop3.Dispose();
    }
    public override KeyValuePair<string, long> gGetMessageInfo(int lSequenceNumber)
    {
      Pop3MessageInfo oMessage = moPop3.GetMessageInfo(lSequenceNumber, Pop3ListFields.SequenceNumber | Pop3ListFields.UniqueId | Pop3ListFields.Size);
      return new KeyValuePair<string, long>(oMessage.UniqueId, oMessage.Length);
    }
    public override byte[] gGetMessageHeaders(int lSequenceNumber)
    {
      using (MemoryStream oStream = new MemoryStream())
      {
        // A zero-byte result gives null; ToArray copies the bytes before the stream is disposed.
        if (moPop3.GetMessageHeaders(lSequenceNumber, oStream) > 0)
          return oStream.ToArray();
      }
      return null;
    }
    public override byte[] gGetMessage(int lSequenceNumber)
    {
      using (MemoryStream oStream = new MemoryStream())
      {
        if (moPop3.GetMessage(lSequenceNumber, oStream) > 0)
          return oStream.ToArray();
      }
      return null;
    }
    public override bool gbDeleteMessage(int lSequenceNumber)
    {
      try
      {
        moPop3.Delete(lSequenceNumber);
      }
      catch (Exception)
      {
        // Any failure from the server is reported only as false.
        return false;
      }
      return true;
    }
  }
}
