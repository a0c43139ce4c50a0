/*
 * Loads and fills order-related e-mail content. A mail template's sender, subject, text, contact
 * settings and address lists are read into a DynamicObject property bag, and a template ID is
 * chosen for sales orders, purchase orders or reminders through a chain of fallbacks. Signature
 * and order/project placeholders in subject and body are replaced, and system events raised before
 * and after the replacement may rewrite the texts or return their own result. A sales order's
 * receiving address, contact and e-mail are resolved, optionally redirected to invoice or delivery
 * addresses by general properties, and the document IDs attached to an order are collected.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.MailTools
{
  public partial class MailTools
  {
    #region Mailtexte / Vorlagen

    /// <summary>
    /// Returns null when no template row exists for lTemplateID or no sender address can be found.
    /// Otherwise it returns a DynamicObject with FromAddress, MailTemplateSubject, TemplateText,
    /// the five contact fields, CC and BCC, plus To only when bWithToAddresses is true.
    /// </summary>
    public static Sys.Tools.DynamicObject goMailTemplateData(ClientInfo oClientInfo, int lTemplateID, string sLanguage,
                                                         bool bWithToAddresses)
    {
      var oResult = new Sys.Tools.DynamicObject();

      // A null or empty language falls back to the client's current language, so the text join
      // below always filters on one language.
      if (sLanguage.bIsNullOrEmpty()) sLanguage = oClientInfo.oClientProperties.sCurrentLanguage;

      // The LEFT JOIN keeps the template row even when it has no text in that language, so sender
      // and contact fields are still read in that case.
      string sSQL =
        $"SELECT tt.MailTemplateSubject,tt.TemplateText,t.MailTemplateFrom,t.MailTemplateFromAlias,t.CreateContact,t.ContactType,t.ContactTopic,t.ContactResult,t.ContactDesc FROM tdMailTemplates t LEFT JOIN tdMailTemplateTexts tt ON t.MailTemplateID= tt.MailTemplateID AND TemplateLanguage={sLanguage.gs2Sql()} WHERE t.MailTemplateID={lTemplateID.ToString()}";

      var oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

      // EOF here means no template with this ID exists.
      if (oRS.EOF)
        return null;
      else
      {
        var sFromAddress = oRS["MailTemplateFrom"].sValue;

        // A template without its own sender uses the system default address.
        if (sFromAddress.bIsNullOrEmpty())
        {
          sFromAddress = Sys.Email.EMailAddress.GetDefaultAddress(oClientInfo);
        }
        else
        {
          //anzeigenamen hinter die mailadresse
          var sMailTemplateFromAlias = oRS["MailTemplateFromAlias"].sValue;
          // The alias is added only when one is set and the stored address does not contain "$,$";
          // the EMailAddress built from both supplies the combined sender string.
          if (!string.IsNullOrEmpty(sMailTemplateFromAlias) && !sFromAddress.Contains("$,$"))
          {
            var oAddressFrom = new Sys.Email.EMailAddress(sFromAddress, sMailTemplateFromAlias);
            sFromAddress = oAddressFrom.sAddress;
          }
        }

        // The default address can also be empty, and then the whole result is null.
        if (sFromAddress.bIsNullOrEmpty())
          return null;
        else
        {
          oResult.set_Prop("FromAddress", sFromAddress);

          oResult.set_Prop("MailTemplateSubject", oRS["MailTemplateSubject"].sValue);
          oResult.set_Prop("TemplateText", oRS["TemplateText"].sValue);

          oResult.set_Prop("CreateContact", oRS["CreateContact"].sValue);
          oResult.set_Prop("ContactType", oRS["ContactType"].sValue);
          oResult.set_Prop("ContactTopic", oRS["ContactTopic"].sValue);
          oResult.set_Prop("ContactResult", oRS["ContactResult"].sValue);
          oResult.set_Prop("ContactDesc", oRS["ContactDesc"].sValue);

          // gbGetTemplateAdresses fills these three collections through ref, and each of them is
          // enumerated below.
          Sys.Tools.Collection oAdreesses = null;
          Sys.Tools.Collection oAdreessesCC = null;
          Sys.Tools.Collection oAdreessesBCC = null;

          string sToList = "";
          string sCCList = "";
          string sBCCList = "";

          gbGetTemplateAdresses(oClientInfo, lTemplateID, ref oAdreesses, ref oAdreessesCC, ref oAdreessesBCC);

          if (bWithToAddresses)
          {
            foreach (Sys.Email.EMailAddress oAddress in oAdreesses)
            {
              // A separator goes only before entries after the first; for example, a@x and b@y
              // give "a@x;b@y", and an empty collection gives "".
              if (sToList.bIsNotNullOrEmpty()) sToList += ";";

              sToList += oAddress.sAddress;
            }

            // The To key is left out entirely when bWithToAddresses is false, while CC and BCC are
            // always set, possibly to "".
            oResult.set_Prop("To", sToList);
          }

          foreach (Sys.Email.EMailAddress oAddress in oAdreessesCC)
          {
            if (sCCList.bIsNotNullOrEmpty()) sCCList += ";";

            sCCList += oAddress.sAddress;
          }

          foreach (Sys.Email.EMailAddress oAddress in oAdreessesBCC)
          {
            if (sBCCList.bIsNotNullOrEmpty()) sBCCList += ";";

            sBCCList += oAddress.sAddress;
          }

          oResult.set_Prop("CC", sCCList);
          oResult.set_Prop("BCC", sBCCList);

          return oResult;
        }
      }
    }

    /// <summary> Old method for getting a fallback template ID</summary>
    /// <param name="oClientInfo"></param>
    /// <param name="lType"></param>
    /// <param name="lOrderID"></param>
    /// <returns></returns>
    public static int glGetOrderMailTemplateID(ClientInfo oClientInfo, int lType, int lOrderID)
    {
      // 0 means no template found yet; each fallback step below runs only while the result is
      // still 0.
      int lResult = 0;

      // lType 0 reads the sales order tables, 1 the purchase order tables and 2 the reminder
      // tables, where lOrderID is used as the reminder ID. Any other type, or an lOrderID of 0,
      // skips straight to the user and general defaults.
      if (lOrderID != 0)
      {
        // For sales orders, the order type and division are read first, then the template for that
        // exact pair in tdSalesOrderTypeDivisions.
        if (lType == 0)
        {
          //Auftragsart holen
          int lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lOrderID.ToString());

          //Kostenstelle holen
          int lDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrders", "OrderID=" + lOrderID.ToString());

          //Maskenvorlage aus Auftragsart + Kostenstelle holen
          lResult = DataMethods.glGetDBValue(oClientInfo, "MailTemplateID", "tdSalesOrderTypeDivisions", "OrderType=" + lOrderType.ToString() + " AND DivisionNr=" + lDivisionNr.ToString());

          // When no template is stored for the type and division pair, the template of the order
          // type alone is used.
          if (lResult == 0)
            //Maskenvorlage aus Auftragsart holen
            lResult = DataMethods.glGetDBValue(oClientInfo, "OrderTypeMailTemplateID", "tdSalesOrderTypes", "OrderType=" + lOrderType.ToString());
        }
        else if (lType == 1)
        {
          //Kostenstelle holen
          int lDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString());

          //Auftragsart holen
          int lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString());

          //Maskenvorlage aus Auftragsart + Kostenstelle holen
          lResult = DataMethods.glGetDBValue(oClientInfo, "MailTemplateID", "tdPurchaseOrderTypeDivisions", "OrderType=" + lOrderType.ToString() + " AND DivisionNr=" + lDivisionNr.ToString());

          // Same two-step lookup as the sales branch, run against the purchase order tables.
          if (lResult == 0)
            //Maskenvorlage aus Auftragsart holen
            lResult = DataMethods.glGetDBValue(oClientInfo, "OrderTypeMailTemplateID", "tdPurchaseOrderTypes", "OrderType=" + lOrderType.ToString());
        }
        else if (lType == 2)
          lResult = DataMethods.glGetDBValue(oClientInfo, "MailTemplateID", "tdReminderResults r LEFT JOIN tdReminderLevels rl ON rl.LevelId=r.LevelId", "ReminderId=" + lOrderID.ToString());
      }

      // The current user's default from tdMailDefaultProperties is stored as text and converted
      // with glCInt.
      if (lResult == 0)
        //Maskenvorlage aus default Benutzerkonfigurationswerten holen
        lResult = glCInt(DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='OrderMailTemplateID'  AND UserID=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)));

      // Last fallback is the general property, which may itself be 0, so callers can still receive
      // 0.
      if (lResult == 0)
        //Maskenvorlage aus Allgemeinen Eigenschaften holen
        lResult = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "OrderMailTemplateID");

      // Example: a sales order whose type has no division entry but whose type has template 7
      // returns 7 without touching the user or general defaults.
      return lResult;
    }

    /// <summary>
    /// Returns a comma-separated list of document IDs referenced by the order for sEntity
    /// "SalesOrders" or "PurchaseOrders"; any other entity gives "". Rows with
    /// ExcludeFromOrderEMail equal to -1 are left out, and a null value counts as 0, so those rows
    /// are included.
    /// </summary>
    public static string gsGetOrderDocumentIDs(ClientInfo oClientInfo, string sEntity, int lOrderID)
    {
      Recordset oRS;

      switch (sEntity)
      {
        case "SalesOrders":
          // The joins restrict documents to references whose reference type has EntityName
          // 'SalesOrders' and whose ReferenceID is this order.
          oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdDocuments LEFT JOIN tdDocumentGroups ON " +
                                                                 "tdDocuments.DocumentGroup = tdDocumentGroups.DocumentGroupName join tdDocumentReferences ON tdDocuments.DocumentID =" +
                                                                 "tdDocumentReferences.DocumentID  join tsDocumentReferenceTypes ON  " +
                                                                 $" tdDocumentReferences.TypeID=tsDocumentReferenceTypes.TypeID AND EntityName='SalesOrders' AND ReferenceID={lOrderID.ToString()} AND ISNULL(ExcludeFromOrderEMail,0) <> -1");

          string sResultDocumentIDs = "";
          // Example: rows with DocumentID 5 and 9 give "5,9"; no rows give "".
          while (!oRS.EOF)
          {
            if (sResultDocumentIDs.bIsNotNullOrEmpty()) sResultDocumentIDs += ",";

            sResultDocumentIDs += oRS["DocumentID"].sValue;
            oRS.MoveNext();
          }

          return sResultDocumentIDs;

        case "PurchaseOrders":
          // Same query as the sales branch, but with EntityName 'PurchaseOrders'.
          oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo,
            "SELECT * FROM tdDocuments LEFT JOIN tdDocumentGroups ON " +
            "tdDocuments.DocumentGroup = tdDocumentGroups.DocumentGroupName join tdDocumentReferences ON tdDocuments.DocumentID =" +
            "tdDocumentReferences.DocumentID  join tsDocumentReferenceTypes ON  " +
            $" tdDocumentReferences.TypeID=tsDocumentReferenceTypes.TypeID And EntityName='PurchaseOrders' AND ReferenceID={lOrderID.ToString()} AND ISNULL(ExcludeFromOrderEMail,0) <> -1");

          string sPurchaseResultDocumentIDs = "";

          while (!oRS.EOF)
          {
            if (sPurchaseResultDocumentIDs.bIsNotNullOrEmpty()) sPurchaseResultDocumentIDs += ",";
            sPurchaseResultDocumentIDs += oRS["DocumentID"].sValue;
            oRS.MoveNext();
          }

          return sPurchaseResultDocumentIDs;

        // Unknown entity names return an empty list without querying.
        default:
          return "";
      }
    }

    /// <summary> changes the Placeholder $signature in a string </summary>
    /// <param name="oClientInfo"> </param>
    /// <param name="oAddressTo"> </param>
    /// <param name="sText"> </param>
    /// <param name="bConvertSignatur"> flag for native converion </param>
    /// <returns> </returns>
    public static string gsChangeSignaturPlaceholder(ClientInfo oClientInfo, Sys.Email.EMailAddress oAddressTo, string sText,
                                                     bool bConvertSignatur)
    {
      // A null or empty text returns string.Empty, not null.
      if (string.IsNullOrEmpty(sText))
        return string.Empty;

      // Matches "$Signature", then any run of commas, periods, word characters or spaces, then
      // "$", such as "$Signature$" or "$Signature,Sales$".
      var oReg = new Regex(@"\$Signature[,\.\w ]*\$");
      var oMatch = oReg.Match(sText);
      while (oMatch.Success)
      {
        string sPlaceholder = oMatch.Value;
        string sTemplName = sPlaceholder;
        int lTemplateID = 0;
        // Placeholders longer than 12 characters carry a template name. Substring(11, Length-12)
        // skips "$Signature" plus one separator character and drops the closing "$"; for example,
        // "$Signature,Sales$" (17 characters) yields "Sales". Shorter forms keep lTemplateID at 0.
        if (sTemplName.Length > 12)
        {
          sTemplName = sTemplName.Substring(11, sTemplName.Length - 12);
          // Only templates flagged ShowSignature=-1 qualify, and the name is passed as a query
          // parameter.
          lTemplateID = DataMethods.glGetDBValuePQ(oClientInfo, "MailTemplateID", "tdMailTemplates", "MailTemplateName=@MailTemplateName AND ShowSignature=-1", new QueryParams("MailTemplateName", sTemplName));
        }

        // The plain "$Signature$" reaches gsGetSignatureText with lTemplateID 0.
        string sSignatur = gsGetSignatureText(oClientInfo, lTemplateID, oAddressTo);

        // Conversion with gsConvertMailText runs only when the caller asks for it and the
        // signature is non-empty; gChangeSignaturPlaceholder passes true for the plain-text body.
        if (bConvertSignatur)
        {
          //nativ konvertieren
          if (!string.IsNullOrEmpty(sSignatur))
            sSignatur = gsConvertMailText(sSignatur, false);
        }

        // Replace swaps every occurrence of this exact placeholder. Because matches come from the
        // text as it was before any replacement, inserted signature text is never rescanned for
        // placeholders.
        sText = sText.Replace(sPlaceholder, sSignatur);

        oMatch = oMatch.NextMatch();
      }

      return sText;
    }

    /// <summary>changes the Placeholder $signature in a string</summary>
    /// <param name="oClientInfo"> </param>
    /// <param name="oAddressTo"></param>
    /// <param name="sMailHTML"> </param>
    /// <param name="sMailText"> </param>
    public static void gChangeSignaturPlaceholder(ClientInfo oClientInfo, Sys.Email.EMailAddress oAddressTo, ref string sMailHTML, ref string sMailText)
    {
      // Both bodies are checked for the plain "$Signature$" placeholder before any signature is
      // loaded.
      bool bInHTML = InStr(1, sMailHTML, "$Signature$", true) > 0;
      bool bInText = InStr(1, sMailText, "$Signature$", true) > 0;

      // The signature is fetched once and only when at least one body needs it.
      if (bInHTML | bInText)
      {
        string sSignatur = gsGetSignatureText(oClientInfo, oAddressTo);

        // The HTML body receives the signature unconverted.
        if (bInHTML)
          sMailHTML = Replace(sMailHTML, "$Signature$", sSignatur, true);
          

        // The text body gets the converted form; conversion happens after the HTML replacement, so
        // the HTML keeps the original signature.
        if (bInText)
        {
          //nativ konvertieren
          sSignatur = gsConvertMailText(sSignatur, false);
          
          sMailText = Replace(sMailText, "$Signature$", sSignatur, true);
        }
      }

      //Streamlinesignaturen
      sMailHTML = gsChangeSignaturPlaceholder(oClientInfo, oAddressTo, sMailHTML, false);
      // A regex pass then handles the named "$Signature...$" variants, leaving HTML unconverted
      // and converting for the plain-text body.
      sMailText = gsChangeSignaturPlaceholder(oClientInfo, oAddressTo, sMailText, true);
    }

    /// <summary>
    /// Reads the AdminUser property and returns it only when those initials exist in
    /// tsDatabaseUsers; otherwise it returns "".
    /// </summary>
    public static string gsGetAdminUser(ClientInfo oClientInfo)
    {
      string sResult = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='AdminUser'");

      //Test ob Adminbenutzer in den Benutzern vorhanden ist, ansonsten ist er unbrauchbar
      if (!DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsDatabaseUsers", "UserInitials=" + sResult.gs2Sql()))
        return "";

      return sResult;
    }


    #region Platzhalter ersetzen

    /// <summary>
    /// Wird zum Maileinsetzen von Laufzetteln und Aufträgen verwendet.
    /// </summary>
    public static bool gbReplaceOrderMailPlaceholders(ClientInfo oClientInfo, ref string sSubject, ref string sTextTemplate, int lOrderID, int lOrderType)
    {
      // Every value starts empty, so placeholders become "" when lOrderID is 0 or the order row is
      // missing.
      string sOrderNr = string.Empty;
      string sOrderType = string.Empty;
      string sOrderRefText = string.Empty;
      string sOrderReceipt = string.Empty;
      string sOrderPartner = string.Empty;
      string sOrderRefNr = string.Empty;
      string sOrderCompanyName = string.Empty;
      string sOrderDate = string.Empty;
      string sOrderRefDate = string.Empty;
      string sOrderCuNr = string.Empty;
      string sOrderSuNr = string.Empty;
      string sOrderTrNr = string.Empty;
      string sOrderSumGross = string.Empty;
      string sOrderCurrUnit = string.Empty;
      int lProjectID = 0;


      // The before-event receives order ID, type, subject and text. Handlers may rewrite Subject
      // and Text, or set Return to skip all replacement and supply Result.
      Sys.Tools.DynamicObject oArgs = new Sys.Tools.DynamicObject();
      oArgs.set_Prop("OrderID", lOrderID);
      oArgs.set_Prop("OrderType", lOrderType);
      oArgs.set_Prop("Subject", sSubject);
      oArgs.set_Prop("Text", sTextTemplate);
      Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BaseMailTools", "ReplaceOrderMailPlaceholders", "", oArgs);

      // Subject and Text are read back even when no handler changed them.
      sSubject = oArgs.get_sProp("Subject", "");
      sTextTemplate = oArgs.get_sProp("Text", "");
      // Return set to true ends processing here, with Result defaulting to false.
      if (oArgs.get_bProp("Return", false))
        return oArgs.get_bProp("Result", false);

      #region Variablen füllen

      if (lOrderID != 0)
      {
        string sOrderTable;
        // These columns are common to both order tables; each branch below adds the same four
        // aliases, so the reading code is identical for both tables.
        string sFields = "OrderNumber,OrderTypeDesc,ReferenceText,Language,ReferenceSign, ReferenceOrderNumber, Name1, OrderDate";
        // Type 1 reads purchase orders, using SupplierDate as ReferenceDate and empty customer and
        // tracking numbers. Every other type reads sales orders, with an empty supplier number.
        if (lOrderType == 1)
        {
          sOrderTable = "tdPurchaseOrders";
          sFields += ",SupplierDate AS ReferenceDate, '' AS CustomerNumber, SupplierNumber, '' AS ParcelTrackingNumber";
        }
        else
        {
          sOrderTable = "tdSalesOrders";
          sFields += ",ReferenceDate, CustomerNumber, '' AS SupplierNumber, ParcelTrackingNumber";
        }

        // Sum, currency and project ID are read for both order kinds; ProjectID feeds the project
        // placeholders below.
        sFields += ",OrderSumGross,CurrUnit,ProjectID";

        var oRS = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sOrderTable, "OrderID=" + lOrderID.ToString());

        if (!oRS.EOF)
        {
          sOrderNr = oRS["OrderNumber"].sValue;
          sOrderType = oRS["OrderTypeDesc"].sValue;
          sOrderRefText = oRS["ReferenceText"].sValue;

          // The order type description is translated into the order's own Language for
          // $OrderTypeDescTrans$.
          sOrderReceipt = Sys.Main.Dictionary.gsTranslateUserLanguage(oClientInfo, sOrderType, oRS["Language"].sValue);

          sOrderRefNr = oRS["ReferenceSign"].sValue;
          sOrderPartner = oRS["ReferenceOrderNumber"].sValue;
          sOrderCompanyName = oRS["Name1"].sValue;
          // Dates use the current culture's short date format.
          sOrderDate = oRS["OrderDate"].dtValue.ToShortDateString();
          sOrderRefDate = oRS["ReferenceDate"].dtValue.ToShortDateString();
          sOrderCuNr = oRS["CustomerNumber"].sValue;
          sOrderSuNr = oRS["SupplierNumber"].sValue;
          sOrderTrNr = oRS["ParcelTrackingNumber"].sValue;
          // The pattern #,##0.00 gives two decimals with digit grouping.
          sOrderSumGross = Format(oRS["OrderSumGross"].cValue, "#,##0.00");
          sOrderCurrUnit = oRS["CurrUnit"].sValue;
          lProjectID = oRS["ProjectID"].lValue;
        }
      }

      // Current date and time come from two separate DateTime.Now reads at replacement time.
      string sOrderCurrentDate = DateTime.Now.ToShortDateString();
      string sOrderCurrentTime = DateTime.Now.ToShortTimeString();

      #endregion

      #region Platzhalter einsetzen

      // An empty subject is skipped. string.Replace is literal and case-sensitive, and
      // $OrderTypeDesc$ does not occur inside $OrderTypeDescTrans$, so the replacement order does
      // not matter.
      if (!string.IsNullOrEmpty(sSubject))
      {
        sSubject = sSubject.Replace("$OrderNumber$", sOrderNr);
        sSubject = sSubject.Replace("$OrderTypeDesc$", sOrderType);
        sSubject = sSubject.Replace("$ReferenceText$", sOrderRefText);

        sSubject = sSubject.Replace("$OrderTypeDescTrans$", sOrderReceipt);

        sSubject = sSubject.Replace("$ReferenceSign$", sOrderRefNr);
        sSubject = sSubject.Replace("$ReferenceOrderNumber$", sOrderPartner);
        sSubject = sSubject.Replace("$Name1$", sOrderCompanyName);
        sSubject = sSubject.Replace("$OrderDate$", sOrderDate);
        sSubject = sSubject.Replace("$ReferenceDate$", sOrderRefDate);
        sSubject = sSubject.Replace("$CurrentDate$", sOrderCurrentDate);
        sSubject = sSubject.Replace("$CurrentTime$", sOrderCurrentTime);
        sSubject = sSubject.Replace("$CustomerNumber$", sOrderCuNr);
        sSubject = sSubject.Replace("$SupplierNumber$", sOrderSuNr);
        sSubject = sSubject.Replace("$TrackingNumber$", sOrderTrNr);
        sSubject = sSubject.Replace("$OrderSumGross$", sOrderSumGross);
        sSubject = sSubject.Replace("$CurrUnit$", sOrderCurrUnit);

      }

      // Same placeholder set as the subject, applied to the body.
      if (!string.IsNullOrEmpty(sTextTemplate))
      {
        sTextTemplate = sTextTemplate.Replace("$OrderNumber$", sOrderNr);
        sTextTemplate = sTextTemplate.Replace("$OrderTypeDesc$", sOrderType);
        sTextTemplate = sTextTemplate.Replace("$ReferenceText$", sOrderRefText);

        sTextTemplate = sTextTemplate.Replace("$OrderTypeDescTrans$", sOrderReceipt);

        sTextTemplate = sTextTemplate.Replace("$ReferenceSign$", sOrderRefNr);
        sTextTemplate = sTextTemplate.Replace("$ReferenceOrderNumber$", sOrderPartner);
        sTextTemplate = sTextTemplate.Replace("$Name1$", sOrderCompanyName);
        sTextTemplate = sTextTemplate.Replace("$OrderDate$", sOrderDate);
        sTextTemplate = sTextTemplate.Replace("$ReferenceDate$", sOrderRefDate);
        sTextTemplate = sTextTemplate.Replace("$CurrentDate$", sOrderCurrentDate);
        sTextTemplate = sTextTemplate.Replace("$CurrentTime$", sOrderCurrentTime);
        sTextTemplate = sTextTemplate.Replace("$CustomerNumber$", sOrderCuNr);
        sTextTemplate = sTextTemplate.Replace("$SupplierNumber$", sOrderSuNr);
        sTextTemplate = sTextTemplate.Replace("$TrackingNumber$", sOrderTrNr);
        sTextTemplate = sTextTemplate.Replace("$OrderSumGross$", sOrderSumGross);
        sTextTemplate = sTextTemplate.Replace("$CurrUnit$", sOrderCurrUnit);
      }

      // Projektdaten
      if (InStr(-1, sSubject, "$Project", false) > 0 || InStr(-1, sSubject, "$Projekt", false) > 0 || InStr(-1, sTextTemplate, "$Project", false) > 0 || InStr(-1, sTextTemplate, "$Projekt", false) > 0)
      {
        // This block runs only when the subject or body contains "$Project" or "$Projekt". Without
        // a project ID, all three values stay empty and the project placeholders are removed.
        string sProjectNumber = "";
        string sMatchcode = "";
        string sEmployeeInitials = "";

        if (lProjectID != 0)
        {
          sProjectNumber = DataMethods.gsGetDBValue(oClientInfo, "ProjectNumber", "tdProjects", "ProjectID=" + lProjectID.ToString());
          sMatchcode = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProjects", "ProjectID=" + lProjectID.ToString());
          sEmployeeInitials = DataMethods.gsGetDBValue(oClientInfo, "ProjectManager", "tdProjects", "ProjectID=" + lProjectID.ToString());

          if (sEmployeeInitials.bIsNotNullOrEmpty())
          {
            // ProjectManager holds user initials, which are turned into the user's name for
            // $Projekt-Verantwortlicher$.
            sEmployeeInitials = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsDatabaseUsers", "UserInitials=" + sEmployeeInitials.gs2Sql());
          }
        }

        // Betreff aufbereiten
        sSubject = sSubject.Replace("$ProjectNumber$", sProjectNumber);
        // English and German placeholder names are both replaced, each in subject and body.
        sTextTemplate = sTextTemplate.Replace("$ProjectNumber$", sProjectNumber);
        sSubject = sSubject.Replace("$ProjectDesc$", sMatchcode);
        sTextTemplate = sTextTemplate.Replace("$ProjectDesc$", sMatchcode);
        sSubject = sSubject.Replace("$Projekt-Bezeichnung$", sMatchcode);
        sTextTemplate = sTextTemplate.Replace("$Projekt-Bezeichnung$", sMatchcode);
        sSubject = sSubject.Replace("$Projekt-Projektnummer$", sProjectNumber);
        sTextTemplate = sTextTemplate.Replace("$Projekt-Projektnummer$", sProjectNumber);
        sSubject = sSubject.Replace("$Projekt-Verantwortlicher$", sEmployeeInitials);
        sTextTemplate = sTextTemplate.Replace("$Projekt-Verantwortlicher$", sEmployeeInitials);
      }

      #endregion

      // The after-event sees the final texts and may rewrite them again, or override the return
      // value through Return and Result.
      oArgs.set_Prop("Subject", sSubject);
      oArgs.set_Prop("Text", sTextTemplate);
      Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "BaseMailTools", "ReplaceOrderMailPlaceholders", "", oArgs);

      sSubject = oArgs.get_sProp("Subject", "");
      sTextTemplate = oArgs.get_sProp("Text", "");

      if (oArgs.get_bProp("Return", false))
        return oArgs.get_bProp("Result", false);

      // Without an overriding handler, the method always reports success.
      return true;
    }

    #endregion



    #endregion

    #region Allgemein

    /// <summary>
    /// Delegates to EMailAddress for the system default e-mail.
    /// </summary>
    public static string sGetDefaultEMail(ClientInfo oClientInfo) => Sys.Email.EMailAddress.GetDefaultEMail(oClientInfo);

    /// <summary>
    /// Uses the "EMail" column.
    /// </summary>
    public static bool gbGetSalesOrderReceiverEMail(ClientInfo oClientInfo, int lOrderID, ref int lAddressID, ref int lContactID, ref string sEMail)
    {
      return gbGetSalesOrderReceiverEMail(oClientInfo, lOrderID, ref lAddressID, ref lContactID, ref sEMail, "EMail");
    }

    /// <summary>
    /// Keeps the order's contact, since bNoContact is false.
    /// </summary>
    public static bool gbGetSalesOrderReceiverEMail(ClientInfo oClientInfo, int lOrderID, ref int lAddressID, ref int lContactID, ref string sEMail, string sEMailColumn)
    {
      return gbGetSalesOrderReceiverEMail(oClientInfo, lOrderID, ref lAddressID, ref lContactID, ref sEMail, sEMailColumn, false);
    }

    /// <summary>
    /// Always returns true. It fills lAddressID and lContactID, and fills sEMail only when the
    /// caller passed it blank. The order's own address and contact are read first; with
    /// SalesOrderMailsUseDiffAddresses enabled, an invoice or delivery address can replace them.
    /// </summary>
    public static bool gbGetSalesOrderReceiverEMail(ClientInfo oClientInfo, int lOrderID, ref int lAddressID, ref int lContactID, ref string sEMail, string sEMailColumn, bool bNoContact)
    {
      int lOrderAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesOrders", "OrderID=" + lOrderID.ToString());
      int lOrderContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdSalesOrders", "OrderID=" + lOrderID.ToString());

      int lOverrideAddressID = 0;
      int lOverrideContactID = 0;
      string sOverrideEMail = "";

      //Adressen für Versand / Rechnung
      if (Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderMailsUseDiffAddresses", false))
      {
        // Fallback is on unless SalesOrderMailsUseDiffAddressesNoFallback is set. With fallback,
        // an override address with no e-mail is dropped, and the order's own address is used
        // instead.
        bool bOverrideFallback = !Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderMailsUseDiffAddressesNoFallback", false);

        //Rechnungsmail
        if (DataMethods.gbDBExists(oClientInfo, "OrderID", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType ", "Fincancials<>0 AND OrderID = " + lOrderID.ToString()))
        {
          // For order types with Fincancials<>0, the customer in InvoiceTo supplies the address
          // via tdCustomers; InvoiceTo 0 means no override.
          int lInvoiceTo = DataMethods.glGetDBValue(oClientInfo, "InvoiceTo", "tdSalesOrders", "OrderID=" + lOrderID.ToString());
          if (lInvoiceTo != 0)
          {
            int lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lOrderID.ToString());

            lOverrideAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lInvoiceTo.ToString());
            // The contact comes from the order type's contact assignment for that address.
            lOverrideContactID = glGetSalesOrderTypeContact(oClientInfo, lOrderType, lOverrideAddressID);
            sOverrideEMail = gsGetEMail(oClientInfo, lOverrideAddressID, lOverrideContactID, sEMailColumn);
            // Without fallback, the override address is kept even when it has no e-mail, so sEMail
            // may end up empty.
            if (sOverrideEMail.bIsNullOrEmpty() && bOverrideFallback)
            {
              lOverrideAddressID = 0;
              lOverrideContactID = 0;
            }
          }
        }
        //Versandbestätigungsmail
        else if (DataMethods.gbDBExists(oClientInfo, "OrderID", "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType ", "Fincancials = 0 AND ABS(StateOutput) > 1 AND OrderID = " + lOrderID.ToString()))
        {
          // Non-financial orders with ABS(StateOutput) > 1 use the delivery address, if one is
          // set.
          int lDeliveryAddressID = DataMethods.glGetDBValue(oClientInfo, "DeliveryAddressID", "tdSalesOrders", "OrderID=" + lOrderID.ToString());
          if (lDeliveryAddressID != 0)
          {
            int lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lOrderID.ToString());

            lOverrideAddressID = lDeliveryAddressID;
            lOverrideContactID = glGetSalesOrderTypeContact(oClientInfo, lOrderType, lOverrideAddressID);
            sOverrideEMail = gsGetEMail(oClientInfo, lOverrideAddressID, lOverrideContactID, sEMailColumn);
            if (sOverrideEMail.bIsNullOrEmpty() && bOverrideFallback)
            {
              lOverrideAddressID = 0;
              lOverrideContactID = 0;
            }
          }
        }
      }

      // An override wins over the order's own address. bNoContact clears only the order's own
      // contact, never an override contact.
      if (lOverrideAddressID != 0)
      {
        lAddressID = lOverrideAddressID;
        lContactID = lOverrideContactID;
      }
      else
      {
        lAddressID = lOrderAddressID;
        lContactID = lOrderContactID;

        if (bNoContact) lContactID = 0;
      }

      // A caller-supplied non-blank e-mail is kept as is; only the IDs are updated.
      if (string.IsNullOrWhiteSpace(sEMail))
      {
        // The override e-mail, already looked up, is reused instead of querying again.
        if (sOverrideEMail.bIsNotNullOrEmpty())
        {
          sEMail = sOverrideEMail;
        }
        else
        {
          // Example: no override, order address 10 and contact 3 give the e-mail of contact 3, or
          // of address 10 when the contact has none.
          sEMail = gsGetEMail(oClientInfo, lAddressID, lContactID, sEMailColumn);
        }
      }

      return true;
    }

    /// <summary>
    /// Looks up the active contact with TypeID 0 assigned to this address for the order type.
    /// </summary>
    public static int glGetSalesOrderTypeContact(ClientInfo oClientInfo, int lOrderType, int lAddressID)
    {
      string sWhere = $"otc.AddressID={lAddressID.ToString()} AND otc.TypeID=0 AND c.InActive=0 AND otc.OrderTypeID={lOrderType.ToString()}";

      return DataMethods.glGetDBValue(oClientInfo, "c.ContactID", "tdOrderTypeContacts otc INNER JOIN tdContacts c ON otc.ContactID=c.ContactID", sWhere);
    }

    /// <summary>
    /// Uses the "EMail" column.
    /// </summary>
    public static string gsGetEMail(ClientInfo oClientInfo, int lAddressID, int lContactID) => gsGetEMail(oClientInfo, lAddressID, lContactID, "EMail");

    public static string gsGetEMail(ClientInfo oClientInfo, int lAddressID, int lContactID, string sEMailColumn)
    {
      // The column name goes directly into the query, so it must be one or more letters, digits or
      // underscores. Null or any other value returns "" without querying.
      if (!Regex.IsMatch(sEMailColumn ?? "", @"^\w+$")) return "";

      string sResult = DataMethods.gsGetDBValue(oClientInfo, sEMailColumn, "tdContacts", "ContactID=" + lContactID.ToString());
      // The contact's e-mail is preferred, and the address's e-mail is used when the contact has
      // none.
      if(sResult.bIsNullOrEmpty()) sResult = DataMethods.gsGetDBValue(oClientInfo, sEMailColumn, "tdAddresses", "AddressID=" + lAddressID.ToString());

      return sResult;
    }

	#endregion

	#region Dorrador WebService

	/// <summary>
	/// Methode sendet Email über Dorrador WebService
	/// </summary>
	/// <param name="oClientInfo"></param>
	/// <param name="lMailFormat"></param>
	/// <param name="sFrom"></param>
	/// <param name="sTo"></param>
	/// <param name="sCC"></param>
	/// <param name="sBCC"></param>
	/// <param name="sSubject"></param>
	/// <param name="sBody"></param>
	/// <returns></returns>
	public static bool gbSendMailDorradorWebService(ClientInfo oClientInfo, Sys.Email.wfEnumBodyFormat lMailFormat, string sFrom, string sTo, string sCC, string sBCC, string sSubject, string sBody)
	{
		// Forwards to the fuller overload with 0 as its final argument.
		return gbSendMailDorradorWebService(oClientInfo, lMailFormat, sFrom, sTo, sCC, sBCC, sSubject, sBody, 0);
	}

	#endregion

}
}
