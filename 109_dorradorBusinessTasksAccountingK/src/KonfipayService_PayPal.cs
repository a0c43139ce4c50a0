/*
 * Reads balance-affecting transactions from the PayPal reporting API for a time range.
 * PayPalService picks the live or sandbox host, or a configured URL, and gets an OAuth token
 * through the PayPal SDK when it is constructed. It then requests pages of 25 transactions with
 * that token. GetAllTransactions walks pages from 1 up to the reported total and retries a page
 * once after a 401 with a fresh token. Each JSON transaction entry becomes a TransactionInfo.
 * Failures are added to the client's error list and end the walk with what was collected so far.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using PayPal.Api;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Xml;
using dorrador.Sys.Data;
using DynamicObject = dorrador.Sys.Tools.DynamicObject;

using XmlFunctions = dorrador.Sys.Xml.XmlFunctions;

namespace dorrador.BusinessTasks.Accounting.Konfipay {
    /// <summary>
    /// Holds the mode, host and token shared by all requests. The token is fetched once in the
    /// constructor and replaced only by GetAccessToken.
    /// </summary>
    public class PayPalService {
        private string msPage;
        private string msMode;
        private ClientInfo moClientInfo;

        private Credentials moCredentials;
        private string msToken;

        /// <summary>Neuer Verbindung mit bestimmtem Paypalaccount erstellen</summary>
        /// <param name="sId">PayPal ClientId des Accounts, meistens Mail</param>
        /// <param name="sPwd">PayPal Secret des Accounts</param>
        public PayPalService(ClientInfo oClientInfo, string sId, string sPwd, bool bLive) {
            // moClientInfo must be set before mInitMode, which reads a user preference through it.
            // The token request needs the mode, the host and the credentials, so it runs last.
            // Constructing an instance therefore performs a network call.
            moClientInfo = oClientInfo;
            mInitMode(bLive);
            moCredentials = new Credentials() { UUID = sId, Password = sPwd  };
            GetAccessToken();
        }
        /// <summary>
        /// Defaults to the live mode.
        /// </summary>
        public PayPalService(ClientInfo oClientInfo, string sId, string sPwd) : this(oClientInfo, sId, sPwd, true) { }

        private void mInitMode(bool bLive) {
            if (bLive) {
                msMode = "live";
                msPage = "https://api.paypal.com";
            } else {
                msMode = "sandbox";
                msPage = "https://api.sandbox.paypal.com";
            }
            // A configured URL overrides the host of the mode (as BaseKonfipay_URL does for Konfipay).
            string sURL = Sys.Main.User.gsGetUserPreference(moClientInfo, "BasePayPal_URL", false, false, "");
            if (!string.IsNullOrEmpty(sURL))
                msPage = sURL.TrimEnd('/');
        }


        /// <summary>Access Token übers SDK anfordern und speichern</summary>
        public void GetAccessToken() {
            // The SDK reads "mode" and "endpoint" from this dictionary. The endpoint is msPage, so
            // a configured URL also applies to the token request.
            Dictionary<string, string> sdkConfig = new Dictionary<string, string>();
            sdkConfig.Add("mode", msMode);
            sdkConfig.Add("Accept-Language", "de_DE");
            sdkConfig.Add("endpoint", msPage);

            OAuthTokenCredential tc = new OAuthTokenCredential(moCredentials.UUID, moCredentials.Password, sdkConfig);
            // The returned string is stored and later placed as-is in the Authorization header of
            // each reporting request.
            msToken = tc.GetAccessToken();
        }

        /// <summary>
        /// Executes the request, reports the HTTP status through lStatusCode, and parses the whole
        /// body as one JSON object. Errors are not caught here; GetTransactions handles them.
        /// </summary>
        private JObject mGetTransactionDetails(ref int lStatusCode, HttpWebRequest oRequest) {

            using (HttpWebResponse oResponse = (HttpWebResponse)oRequest.GetResponse()) {
                lStatusCode = (int)oResponse.StatusCode;

                using (StreamReader reader = new StreamReader(oResponse.GetResponseStream())) {
                    return JObject.Parse(reader.ReadToEnd());
                }
            }
        }


        private HttpWebRequest mGetTransactionRequest(int lPage, DynamicObject oParams) {

            // Missing dates default to DateTime(0).
            DateTime dtStartdate = oParams.get_dtProp("Startdate", new DateTime(0));
            DateTime dtEnddate = oParams.get_dtProp("Enddate", new DateTime(0));

            string sPfad = msPage + "/v1/reporting/transactions?";
            // Each date is converted to UTC and written in the sortable "s" pattern
            // (yyyy-MM-ddTHH:mm:ss), with "Z" appended to mark UTC.
            sPfad += "start_date=" + dtStartdate.ToUniversalTime().ToString("s", CultureInfo.InvariantCulture) + "Z";
            sPfad += "&end_date=" + dtEnddate.ToUniversalTime().ToString("s", CultureInfo.InvariantCulture) + "Z";
            sPfad += "&fields=transaction_info,payer_info";
            sPfad += "&balance_affecting_records_only=Y";
            if (oParams.get_sProp("TransactionStatus", "") == "S") {
                sPfad += "&transaction_status=S"; //Succesful transaction only
            }
            // The page size is fixed at 25, so the page count from the response is based on that
            // size. The page number is appended last.
            sPfad += "&page_size=" + 25.ToString();
            sPfad += "&page=";

            Uri address = new Uri(sPfad + lPage.ToString());
            HttpWebRequest oRequest = (HttpWebRequest)WebRequest.Create(address);
            
            oRequest.Method = "GET";
            oRequest.ContentType = "application/json";
            oRequest.Accept = "application/json";
            // The token string is sent without an added scheme prefix, unlike the Bearer header
            // built in the other service.
            oRequest.Headers.Add("Authorization", msToken);

            return oRequest;
        }

        

        /// <summary>Gets all transactions on a specific timeframe</summary>
        /// <remarks>Only third party Accounts allowed</remarks>
        public List<TransactionInfo>? GetTransactions(ref int lStatusCode, ref int lTotalPpages, int lPage, DynamicObject oParams) {
            List<TransactionInfo> oRet = new List<TransactionInfo>();
            try {
                HttpWebRequest oRequest = mGetTransactionRequest(lPage, oParams);

                JObject oJson = mGetTransactionDetails(ref lStatusCode, oRequest);

                // The explicit int cast throws if "total_pages" is absent. The general catch below
                // then logs it and returns null.
                lTotalPpages = (int)oJson.SelectToken("total_pages");
                JArray oArrayTransactions = (JArray)oJson["transaction_details"];
                if (oArrayTransactions != null && oArrayTransactions.Count > 0) {
                    foreach (JToken oChild in oArrayTransactions.Children()) {
                        oRet.Add(new TransactionInfo(moClientInfo, oChild));
                    }
                }
                return oRet;
            } catch (WebException oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
                if (oEx.Response != null) {
                    using (HttpWebResponse? errorResponse = (HttpWebResponse)oEx.Response) {
                        lStatusCode = (int)errorResponse.StatusCode;
                        moClientInfo.oErrors.bAdd(mGetErrorMessage(errorResponse));
                    }
                }
                return null;
            } catch (Exception oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
                moClientInfo.LogSysEvent(oEx.ToString());
                return null;
            }
        }

        /// <remarks>Developer.paypal.com recommends to not make paralell requests in order to prevent being rate-limited.<br/>Also the GetAccessToken is called only once by the constructor 
        /// -> an attempt to rediscover an expired token would have to be made manually after the loop ended and another GetAccessToken is called and the whole pagenummer-cycle is looped through again.</remarks>
        public List<TransactionInfo>? GetAllTransactions(DynamicObject oParams) {
            // lStatusCode starts at 200 and lTotalPages at 1, so page 1 is always requested. Each
            // successful call then updates the total.
            int lPage = 1;
            int lTotalPages = 1;
            int lStatusCode = 200;
            List<TransactionInfo> oRet = new List<TransactionInfo>();
            do {
                List<TransactionInfo>? oResponse = GetTransactions(ref lStatusCode, ref lTotalPages, lPage, oParams);
                // A 401 triggers one token refresh and one retry of the same page. If the retry
                // also fails, the loop ends.
                if (lStatusCode == 401) {
                    GetAccessToken();
                    oResponse = GetTransactions(ref lStatusCode, ref lTotalPages, lPage, oParams);
                }
                // Any other status or a null page stops the walk, and the pages already collected
                // are returned. For example, with total_pages 3, pages 1, 2 and 3 are fetched,
                // then lPage becomes 4 and the condition 3 >= 4 ends the loop.
                if (lStatusCode == 200 && oResponse != null) {
                    oRet.AddRange(oResponse);
                } else {
                    break;
                }
                lPage++;
            } while (lTotalPages >= lPage);
            return oRet;
        }

        /// <summary>
        /// Returns the JSON "message" when there is one. For a 400 it appends each detail "issue"
        /// after a space, so message "Bad input" with issues A and B gives "Bad input A B".
        /// Unparseable JSON or an empty message returns the raw body. An empty body returns an
        /// empty string.
        /// </summary>
        private string mGetErrorMessage(HttpWebResponse errorResponse) {
            using (StreamReader reader = new StreamReader(errorResponse.GetResponseStream())) {
                string errorText = reader.ReadToEnd();
                
                if (!string.IsNullOrEmpty(errorText)) {
                    try {
                        JObject oJson = JObject.Parse(errorText);
                        string sErrorMessage = (string)oJson.SelectToken("message");
                        if (!string.IsNullOrEmpty(sErrorMessage)) {
                            if (errorResponse.StatusCode == HttpStatusCode.BadRequest) {
                                JArray oArray = (JArray)oJson["details"];
                                if (oArray != null && oArray.Count > 0) {
                                    foreach (JToken oDetail in oArray.Children()) {
                                        string sDetail = (string)oDetail.SelectToken("issue");
                                        if(!string.IsNullOrEmpty(sDetail)) sErrorMessage += " " + sDetail;
                                    }
                                }
                            }
                            return sErrorMessage;
                        }
                    } catch { }
                    return errorText;
                }
            }
            return string.Empty;
        }
    }

    /// <summary>
    /// Read-only view of one PayPal transaction entry. Values absent from the JSON stay null, or 0
    /// and DateTime.MinValue for the amount and the date.
    /// </summary>
    public class TransactionInfo {
        private string? _paypal_account_id;
        private string? _transaction_id;
        private string? _transaction_type;
        private string? _paypal_reference_id;
        private string? _paypal_reference_id_type;
        private string? _currency_code;
        private decimal _transaction_amount;
        private DateTime _transaction_initiation_date;
        private string? _payer_account_id;
        private string? _payer_email_address;
        private string? _payer_given_name;
        private string? _payer_surname;
        private string? _payer_alternate_full_name;
        private string? _invoice_id;
        private string? _transaction_subject;
        private string? _transaction_note;
        private string? _custom_field;

        public string? sPaypalAccountId { get { return _paypal_account_id; } }
        public string? sTransactionId { get { return _transaction_id; } }
        public string? sTransactionType { get { return _transaction_type; } }
        public string? sCurrencyCode { get { return _currency_code; } }
        public string? sPayerAccountId { get { return _payer_account_id; } }
        public string? sPayerEmailAddress { get { return _payer_email_address; } }
        public string? sPayerGivenName { get { return _payer_given_name; } }
        public string? sPayerSurname { get { return _payer_surname; } }
        public string? sPayerAlternateFullName { get { return _payer_alternate_full_name; } }
        public DateTime dtTransactionInitiationDate { get { return _transaction_initiation_date; } }
        public decimal cAmount { get { return _transaction_amount; } }
        public string? sInvoiceId { get { return _invoice_id; } }
        public string? sTransactionSubject { get { return _transaction_subject; } }
        public string? sTransactionNote { get { return _transaction_note; } }
        public string? sCustomField { get { return _custom_field; } }

        /// <summary>
        /// Fills the fields from the "transaction_info" and "payer_info" sections. Either section
        /// may be missing, and then its fields keep their defaults.
        /// </summary>
        public TransactionInfo(ClientInfo oClientInfo, JToken oInfo) {
            JToken? oTran = oInfo.SelectToken("transaction_info");
            if (oTran != null) {
                _paypal_account_id = (string?)oTran.SelectToken("paypal_account_id");
                _transaction_id = (string?)oTran.SelectToken("transaction_id");
                _transaction_type = (string?)oTran.SelectToken("transaction_event_code");
                _currency_code = (string?)oTran.SelectToken("transaction_amount.currency_code");

                JToken? dTran = oTran.SelectToken("transaction_initiation_date");
                // The date is taken only if Json.NET already parsed it as a Date token. A value
                // left as a plain string is ignored.
                if (dTran != null && dTran.Type == JTokenType.Date) {
                    _transaction_initiation_date = (DateTime)dTran;
                }

                JToken? nTran = oTran.SelectToken("transaction_amount.value");
                if (nTran != null) {
                    // A string amount is parsed with invariant culture and currency style, so
                    // "12.50" gives 12.50. A parse failure leaves 0. A numeric token is cast
                    // directly, and a failed cast is logged with the amount left at 0.
                    if (nTran.Type == JTokenType.String) {
                        decimal.TryParse((string)nTran, NumberStyles.Currency, CultureInfo.InvariantCulture, out _transaction_amount);
                    } else {
                        try {
                            _transaction_amount = (decimal)nTran;
                        } catch (Exception oEx) {
                            oClientInfo.LogSysEvent(oEx.ToString());
                        }
                    }
                }


                _invoice_id = (string?)oTran.SelectToken("invoice_id");
                _transaction_subject = (string?)oTran.SelectToken("transaction_subject");
                _transaction_note = (string?)oTran.SelectToken("transaction_note");
                _custom_field = (string?)oTran.SelectToken("custom_field");
            }

            oTran = oInfo.SelectToken("payer_info");
            if(oTran != null) {
                _payer_account_id = (string?)oTran.SelectToken("account_id");
                _payer_email_address = (string?)oTran.SelectToken("email_address");
                _payer_given_name = (string?)oTran.SelectToken("payer_name.given_name");
                _payer_surname = (string?)oTran.SelectToken("payer_name.surname");
                _payer_alternate_full_name = (string?)oTran.SelectToken("payer_name.alternate_full_name");
            }
        }
    }
}
