/*
 * Speaks POP3 over one StreamHandler connection. A constructor opens the socket and keeps the
 * server greeting. gbLogin authenticates and reads the mailbox totals. The retrieval methods then
 * send LIST, UIDL, TOP, RETR, DELE and RSET by sequence number, and Logout sends QUIT and
 * disconnects. Every command goes through oStreamHandler, whose setter moves the event
 * subscriptions to this class, and mbCheckResponse judges each reply and fills the inherited
 * LastMessage or ErrorMessage. APOP hashes the greeting stored at connect time, so login must
 * follow construction on the same instance.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{
  public class POP3Handler : dorrador.BusinessTasks.Base.MailProvider.Pop3Transfer.Handler
  {
    /// <summary>
    /// Occurs when the connection status changes.
    /// </summary>
    public event StatusChangedEventHandler StatusChanged;

    /// <summary>
    /// Occurs when a client tries to login with bad password.
    /// </summary>
    public event LoginFailedEventHandler LoginFailed;

    /// <summary>
    /// Occurs when a client login attempt is accepted.
    /// </summary>
    public event LoginCompletedEventHandler LoginCompleted;
    /// <summary>
    /// The single connection all commands use; assign it only through the oStreamHandler property
    /// so the event handlers move with it.
    /// </summary>
    private StreamHandler _oStreamHandler;
    private string sUser;
    private string sPassword;
    /// <summary>
    /// Client context; only when this and moFolderInfo are both set does XOAUTH2 login fetch its
    /// token through TokenService.
    /// </summary>
    ClientInfo moClientInfo = null;
    bool bLoadMessageInfoOnNextMessage = true;
    /// <summary>
    /// Selects the login sequence in gbLogin: 1 or 2 try APOP first, 9 uses XOAUTH2, and any other
    /// value tries USER/PASS first.
    /// </summary>
    private Int32 lAuthMethod;
    /// <summary>
    /// Folder properties; only the constructor taking a DynamicObject sets them, the others leave
    /// null.
    /// </summary>
    private DynamicObject moFolderInfo;

    /// <summary>
    /// Connect to the POP3 Server.
    /// </summary>
    /// <param name="Host">Server name or IP adress.</param>
    /// <param name="Port">Port number of the POP3 Server [SSL: 995 | PLAIN: 110]</param>
    /// <param name="UseSSL">Setting to enable or disable encryption.</param>
    /// <param name="ReceiveTimeout">Specifies after how many milliseconds the ReceiveMessage method should throw an exception if it doesn't receive any data from the POP3-server. Set to -1 to activate blocking and set to 0 to activate non blocking.</param>
    /// <param name="SendTimeout">Specifies after how many milliseconds the SendMessage method should throw an exception if at least 1 byte can't be send. Set to -1 to activate blocking and set to 0 to activate non blocking.</param>
    public POP3Handler(string Host, int Port, bool UseSSL = false, int ReceiveTimeout = 120000000, int SendTimeout = 120000000, int lAuthMethod = 0)
    {
      mConnect(null, null, Host, Port, UseSSL, ReceiveTimeout, SendTimeout, lAuthMethod);
    }

    /// <summary>
    /// Same as the first constructor, but the client context lets mConnect read the TLS 1.2 setting
    /// and is kept for OAuth.
    /// </summary>
    public POP3Handler(ClientInfo oClientInfo, string Host, int Port, bool UseSSL = false, int ReceiveTimeout = 120000000, int SendTimeout = 120000000, int lAuthMethod = 0)
    {
      mConnect(oClientInfo, null, Host, Port, UseSSL, ReceiveTimeout, SendTimeout, lAuthMethod);
    }

    /// <summary>
    /// Server, port, SSL flag and auth method come from the folder properties, and both timeouts
    /// are fixed at 120000000.
    /// </summary>
    public POP3Handler(ClientInfo oClientInfo, DynamicObject oFolderInfo)
    {
      moClientInfo = null;
      bLoadMessageInfoOnNextMessage = true;
      mConnect(oClientInfo, oFolderInfo, oFolderInfo.get_sProp("Server"), oFolderInfo.get_lProp("Port"), oFolderInfo.get_bProp("UseSSL"), 120000000, 120000000, oFolderInfo.get_lProp("AuthMethod"));
    }

    /// <summary>
    /// Stores the login context and opens the stream. The one-line greeting is read into
    /// LoginMessage only if Connect succeeds; otherwise LoginMessage keeps its previous value.
    /// </summary>
    private void mConnect(ClientInfo oClientInfo, DynamicObject oFolderInfo, string Host, int Port, bool UseSSL = false, int ReceiveTimeout = 120000000, int SendTimeout = 120000000, int lAuthMethod = 0)
    {
      this.lAuthMethod = lAuthMethod;
      moClientInfo = oClientInfo;
      moFolderInfo = oFolderInfo;
      oStreamHandler = new StreamHandler(Host, Port, UseSSL);
      if (oClientInfo != null)
      {
        // TLS 1.2 is switched on if either the client setting or the general property says so, and
        // it is assigned before Connect, the call that opens the connection.
        oStreamHandler.bUseTls12 = DataTypeFunctions.gbCBool(Settings.gsGetSetting(oClientInfo, "POP3_UseTls12", "")) || GeneralProperties.gbGetGeneralProperty(oClientInfo, "POP3_UseTls12", false);
      }
      if (oStreamHandler.Connect(ReceiveTimeout, SendTimeout))
        LoginMessage = oStreamHandler.ReadLine();
    }

    /// <summary>
    /// Both accessors are synchronized and so lock on this instance. The setter detaches the three
    /// handlers from the old stream and attaches them to the new one, so a replaced stream no
    /// longer reaches this handler and no handler is added twice; removal with a new delegate works
    /// because delegates compare equal by target and method.
    /// </summary>
    private StreamHandler oStreamHandler
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      get { return _oStreamHandler; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        if (_oStreamHandler != null)
        {
          _oStreamHandler.StatusChanged -= new StreamHandler.StatusChangedEventHandler(OnStatusChanged);
          _oStreamHandler.RemoteCertificateChecked -= new StreamHandler.RemoteCertificateCheckedEventHandler(OnRemoteCertificateChecked);
          _oStreamHandler.ErrorOccured -= new StreamHandler.ErrorOccuredEventHandler(OnErrorOccured);
        }
        _oStreamHandler = value;
        if (_oStreamHandler != null)
        {
          _oStreamHandler.StatusChanged += new StreamHandler.StatusChangedEventHandler(OnStatusChanged);
          _oStreamHandler.RemoteCertificateChecked += new StreamHandler.RemoteCertificateCheckedEventHandler(OnRemoteCertificateChecked);
          _oStreamHandler.ErrorOccured += new StreamHandler.ErrorOccuredEventHandler(OnErrorOccured);
        }
      }
    }

    /// <summary>
    /// Classifies a reply. A reply starting '+OK' has its status stripped into LastMessage and
    /// returns true. Anything else returns false and goes to ErrorMessage after a leading '-ERR' is
    /// dropped; '-ERR no such message' leaves ' no such message' with its space. A reply shorter
    /// than three characters returns false and leaves ErrorMessage unchanged.
    /// </summary>
    bool mbCheckResponse(string Data)
    {
      if (Data.Length < 3)
        return false;
      else
      {
        if (Data.Substring(0, 3) == "+OK")
        {
          LastMessage = msStripCommandFlags(Data);
          return true;
        }
        else
        {
          // remove command, is '-ERR ' if it is there
          if (Data.Length > 3 && Data.Substring(0, 4) == "-ERR")
            Data = Data.Substring(4);
          ErrorMessage = Data;
          return false;
        }
      }
    }

    /// <summary>
    /// Strips the '+OK' status and the multi-line terminator. A single-line '+OK 2 320' becomes '2
    /// 320'. A reply containing CRLF is cut at its first CRLF, and that CRLF stays at the start.
    /// Any text ending in CRLF.CRLF loses those five characters.
    /// </summary>
    string msStripCommandFlags(string Data)
    {
      // if data is null, replace with an empty string
      if (Data == null)
        Data = "";
      if (Data.Length >= 3)
      {
        if (Data.Substring(0, 3) == "+OK")
        {
          if (Data.IndexOf(StringFunctions.vbCrLf()) >= 0)
            // remove the first line
            Data = Data.Substring(Data.IndexOf(StringFunctions.vbCrLf()));
          else
          {
            // remove first 3 chars
            Data = Data.Substring(3);

            // if data came with a space, remove it
            if (Data.Length > 0)
            {
              if (Data.Substring(0, 1) == " ")
                Data = Data.Substring(1);
            }
          }
        }
      }
      if (Data.Length >= 5)
      {
        // remove the ending .CRLF
        if (Data.Substring(Data.Length - 5) == StringFunctions.vbCrLf() + "." + StringFunctions.vbCrLf())
          Data = Data.Substring(0, Data.Length - 5);
      }
      return Data;
    }

    string msSendCommand(string Command, bool ReturnResponse = true)
    {
      oStreamHandler.SendMessage(Command, false);
      if (ReturnResponse)
        return Encoding.ASCII.GetString(oStreamHandler.ReadAll("", false, false));
      else
        return "";
    }

    /// <summary>
    /// Passes the stream's status change on to StatusChanged subscribers, if there are any.
    /// </summary>
    private void OnStatusChanged(StreamHandler.StreamHandlerStatus NewStatus)
    {
      if (StatusChanged != null)
      {
        StatusChanged(NewStatus);
      }
    }

    public void OnRemoteCertificateChecked()
    {
    }

    /// <summary>
    /// Stream errors land in the inherited ErrorMessage, the same place mbCheckResponse puts failed
    /// replies.
    /// </summary>
    public void OnErrorOccured(string ErrorMessage)
    {
      this.ErrorMessage = ErrorMessage;
    }

    public bool gbLogin(string User, string Password)
    {
      return gbLogin(User, Password, null);
    }

    /// <summary>
    /// Tries the methods chosen by lAuthMethod in order and stops at the first success through ||.
    /// With the default, a failed USER/PASS is followed by APOP on the same session. On success
    /// LoginCompleted fires before STAT is sent, and true is returned even if STAT fails; on
    /// failure LoginFailed fires. Only the OAuth path uses sClientId.
    /// </summary>
    public override bool gbLogin(string User, string Password, string sClientId)
    {
      string Response = null;
      sUser = User;
      sPassword = Password;

      bool bLoggedIn = false;

      switch (lAuthMethod)
      {
        case 1:
          bLoggedIn = mbAuthenticateUsingApop(sUser, sPassword) || mbAuthenticateUsingUserAndPassword(sUser, sPassword);
          break;
        case 2:
          bLoggedIn = mbAuthenticateUsingApop(sUser, sPassword) || mbAuthenticateUsingUserAndPassword(sUser, sPassword);
          break;
        case 9:
          bLoggedIn = mbAuthenticateUsingOAuth20(sClientId, sUser, sPassword);
          break;
        default:
          bLoggedIn = mbAuthenticateUsingUserAndPassword(sUser, sPassword) || mbAuthenticateUsingApop(sUser, sPassword);
          break;
      }

      if (bLoggedIn)
      {
        if (LoginCompleted != null)
        {
          LoginCompleted();
        }

        // A STAT reply of '+OK 2 320' splits into three parts, giving MessageCount 2 and
        // MailboxSize 320; with fewer parts both stay unchanged.
        Response = oStreamHandler.SendMessage("STAT", true);
        if (mbCheckResponse(Response))
        {
          string[] ResponseParts = StringFunctions.Split(Response, " ");
          if (ResponseParts.Length > 2)
          {
            MessageCount = DataTypeFunctions.glCInt(ResponseParts[1]);
            MailboxSize = DataTypeFunctions.glCInt(ResponseParts[2]);
          }
        }
        return true;
      }
      else
      {
        if (LoginFailed != null)
        {
          LoginFailed();
        }
        return false;
      }
    }

    /// <summary>
    /// PASS is sent only if USER was accepted. Exceptions are swallowed, so transport failures also
    /// return false and let gbLogin try the next method.
    /// </summary>
    private bool mbAuthenticateUsingUserAndPassword(string sUsername, string sPassword)
    {
      try
      {
        if (mbCheckResponse(oStreamHandler.SendMessage("USER " + sUsername, true)))
        {
          return mbCheckResponse(oStreamHandler.SendMessage("PASS " + sPassword, true));
        }
      }
      catch
      {
      }
      return false;
    }

    /// <summary>
    /// https://de.wikipedia.org/wiki/Authenticated_Post_Office_Protocol
    /// https://metacpan.org/pod/Mail::POP3Client
    /// http://www.ietf.org/rfc/rfc1939.txt
    /// </summary>
    private bool mbAuthenticateUsingApop(string sUsername, string sPassword)
    {
      try
      {
        // Timestamp of the form <process-ID.clock@hostname>, where process-ID is the decimal value of the process's PID and clock is the decimal value of the system clock at the time that timestamp is generated.
        Match TimeStampMatch = Regex.Match(LoginMessage, "<.+>");
        if (TimeStampMatch.Success)
        {
          string strTimeStamp = TimeStampMatch.Value;
          string strDigest;

          // The digest is the MD5 of the bracketed timestamp followed by the password, sent as 32
          // lowercase hex characters.
          byte[] buffer = Encoding.ASCII.GetBytes(strTimeStamp + sPassword);

          // create a crypto service provider
          using (var provider = new System.Security.Cryptography.MD5CryptoServiceProvider())
          {
            // compute hash (as byte array)
            byte[] output = provider.ComputeHash(buffer);
            // convert to lowercase hex string (without hyphens)
            strDigest = BitConverter.ToString(output).Replace("-", "").ToLowerInvariant();
          }      
          return mbCheckResponse(oStreamHandler.SendMessage("APOP " + sUsername + " " + strDigest, true));
        }
      }
      catch
      {
      }
      return false;
    }

    /// <summary>
    /// The token comes from TokenService when folder and client info are both set. If they are not,
    /// or that yields nothing, it comes from EmailClient.gsGetTokenForApplication with the POP
    /// scope. The token line is sent only after AUTH XOAUTH2 is answered with a '+' continuation.
    /// Any other answer, an empty token or an exception returns false.
    /// </summary>
    private bool mbAuthenticateUsingOAuth20(string sClientId, string sUsername, string sPassword)
    {
      try
      {
        string SASL_XOAUTH2_ResponseData = null;
        if (moFolderInfo != null && moClientInfo != null)
        {
          TokenService oTokenService = new TokenService(moClientInfo, moFolderInfo);
          SASL_XOAUTH2_ResponseData = oTokenService.gsGetToken();
        }
        if (String.IsNullOrEmpty(SASL_XOAUTH2_ResponseData))
        {
          SASL_XOAUTH2_ResponseData = EmailClient.gsGetTokenForApplication(sClientId, sUsername, sPassword, new string[] { "https://outlook.office365.com/POP.AccessAsUser.All" });
        }
        if (!String.IsNullOrEmpty(SASL_XOAUTH2_ResponseData))
        {
          if (oStreamHandler.SendMessage("AUTH XOAUTH2", true).StartsWith("+"))
          {
            return mbCheckResponse(oStreamHandler.SendMessage(SASL_XOAUTH2_ResponseData, true)); // only simple string response allowed by protocol
          }
        }
      }
      catch
      {
      }
      return false;
    }

    /// <summary>
    /// Sends QUIT, reads one reply line into LogoutMessage without its status, then closes the
    /// stream.
    /// </summary>
    public override void Logout()
    {
      oStreamHandler.SendMessage("QUIT", false);
      LogoutMessage = msStripCommandFlags(oStreamHandler.ReadLine());
      Disconnect();
    }

    void Disconnect()
    {
      oStreamHandler.Disconnect();
    }

    /// <summary>
    /// RSET asks the server to unmark the deletions made in this session; the result is whether the
    /// reply was '+OK'.
    /// </summary>
    public bool gbResetDeletion()
    {
      oStreamHandler.SendMessage("RSET", false);
      string Response = oStreamHandler.ReadLine();
      if (mbCheckResponse(Response)) return true; else return false;
    }

    /// <summary>
    /// Returns the pair (unique ID, size) for one message, using LIST and then UIDL, which is sent
    /// only if LIST succeeded. Replies '+OK 3 1200' and '+OK 3 abc' give ("abc", 1200); a failed
    /// LIST gives ("", 0).
    /// </summary>
    public override KeyValuePair<string, long> gGetMessageInfo(int lSequenceNumber)
    {
      string sMessageID = String.Empty;
      long lSizeData = 0;

      oStreamHandler.SendMessage("LIST " + lSequenceNumber, false);
      String Response = oStreamHandler.ReadLine();
      if (mbCheckResponse(Response))
      {
        string[] ResponseParts = StringFunctions.Split(Response, " ");
        if (ResponseParts.Length > 2)
          lSizeData = DataTypeFunctions.glCInt(ResponseParts[2]);

        oStreamHandler.SendMessage("UIDL " + lSequenceNumber, false);
        Response = oStreamHandler.ReadLine();
        if (mbCheckResponse(Response))
        {
          ResponseParts = StringFunctions.Split(Response, " ");
          if (ResponseParts.Length > 2)
            sMessageID = ResponseParts[2];
        }
      }
      return new KeyValuePair<string, long>(sMessageID, lSizeData);
    }

    /// <summary>
    /// TOP with 0 body lines asks the server for the header section only.
    /// </summary>
    public override byte[] gGetMessageHeaders(int lSequenceNumber)
    {
      string Command = "TOP " + lSequenceNumber + " 0"; // get 0 lines of the actual message (means the top of the message = all header lines)
      oStreamHandler.SendMessage(Command, false);
      // Reads raw bytes up to the CRLF.CRLF marker that ends a POP3 multi-line reply.
      return oStreamHandler.ReadAll(StringFunctions.Chr(13).ToString() + StringFunctions.Chr(10).ToString() + "." + StringFunctions.Chr(13).ToString() + StringFunctions.Chr(10).ToString(), true, false);
    }

    /// <summary>
    /// RETR fetches the whole message, read the same way as the headers, up to the CRLF.CRLF
    /// marker.
    /// </summary>
    public override byte[] gGetMessage(int lSequenceNumber)
    {
      string Response = "RETR " + lSequenceNumber;
      oStreamHandler.SendMessage(Response, false);
      return oStreamHandler.ReadAll(StringFunctions.Chr(13).ToString() + StringFunctions.Chr(10).ToString() + "." + StringFunctions.Chr(13).ToString() + StringFunctions.Chr(10).ToString(), true, false);
    }

    /// <summary>
    /// DELE only marks the message. The server removes it at QUIT, so the deletion takes effect
    /// after Logout, and gbResetDeletion can still undo it before then.
    /// </summary>
    public override bool gbDeleteMessage(int lSequenceNumber)
    {
      oStreamHandler.SendMessage("DELE " + lSequenceNumber, false);
      string Response = oStreamHandler.ReadLine();
      if (mbCheckResponse(Response)) return true; else return false;
    }

    public bool LoadMessageInfoOnNextMessage
    {
      get { return bLoadMessageInfoOnNextMessage; }
      set { bLoadMessageInfoOnNextMessage = value; }
    }

    /// <summary>
    /// This and the following counters read straight from the current stream.
    /// </summary>
    public StreamHandler.StreamHandlerStatus Status
    {
      get { return oStreamHandler.Status; }
    }

    /// <summary>
    /// Gets the duration of the connection in seconds.
    /// </summary>		
    public int ConnectionDuration
    {
      get { return oStreamHandler.ConnectionDuration; }
    }

    public int BytesSent
    {
      get { return oStreamHandler.BytesSent; }
    }

    public int BytesReceived
    {
      get { return oStreamHandler.BytesReceived; }
    }

    public delegate void StatusChangedEventHandler(StreamHandler.StreamHandlerStatus NewStatus);
    public delegate void LoginFailedEventHandler();
    public delegate void LoginCompletedEventHandler();
  }
}
