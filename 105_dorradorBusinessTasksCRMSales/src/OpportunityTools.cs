/*
 * Creates a sales opportunity from a stored sales contact, and decides whether an order's net sum
 * passes its division's opportunity-creation threshold. The creation method reads the contact row
 * and picks a default rating. It then reserves a new opportunity ID and fills a placeholder INSERT
 * statement from the contact, the current user and the client settings. Last, it links the
 * contact's partner to the new opportunity. The check method reads the order's division and the
 * threshold rule, then compares the order's currency-converted net sum with the rule's amount.
 */
using System;
using System.Collections.Generic;
using System.Web;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.CRM.Sales
{
    public class OpportunityTools
    {
        /// <summary>
        /// Returns the new OpportunityID, or 0 after adding an error to oClientInfo.oErrors when
        /// the contact row is missing or no rating can be found; an lCustomerID of 0 is stored as
        /// null.
        /// </summary>
        public static int glCreateOpportunityFromSalesContact(ClientInfo oClientInfo, int lSalesContactID, int lCustomerID)
        {
            Recordset oContact = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesContacts", "ContactID=" + lSalesContactID);
            if (oContact.EOF)
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Kontakt konnte nicht geöffnet werden"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return 0;
            }
            
            // Taking the highest Opp Rating as creation default
            int lDefaultRating = DataMethods.glGetDBValue(oClientInfo, "RatingID", "tdSalesOpportunityRatings", "1=1 ORDER BY RatingID DESC");
            // A result of 0 is treated as "no rating defined", so the method stops before any ID
            // is reserved or row written.
            if (lDefaultRating == 0)
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Bitte legen Sie zunächst eine Chancenbewertung an!"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return 0;
            }
            
            // The same ID becomes the opportunity's key, the return value and the OpportunityID of
            // the partner link inserted below.
            int lOpportunityID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOpportunities");
            string sQuery = "INSERT INTO tdSalesOpportunities(OpportunityID, OpportunityDesc, OrderSum, CurrUnit, OpportunityRating, EntryDate, CreationDate, CreationUser, OpportunityDate, DivisionNr, OrderSumInternal, AddressID, RepresentativeID,CustomerID,SalesContactID) ";
            // Every token is wrapped in dollar signs, so replacing "$1$" cannot touch "$10$" to
            // "$13$", and "$5$" cannot touch "$5a$"; the order of the Replace calls below
            // therefore does not matter.
            sQuery += " VALUES($1$,$2$,$3$,$4$,$5$,$5a$,$6$,$6a$,$7$,$8$,$9$,$10$,$11$,$12$,$13$)";
            sQuery = StringFunctions.Replace(sQuery, "$1$", lOpportunityID);
            // ContactDesc is cut to its first 100 characters before being quoted for SQL.
            sQuery = StringFunctions.Replace(sQuery, "$2$", DataTools.gsStr2Sql(StringFunctions.Left(oContact.get_Fields("ContactDesc").sValue,100)));
            // OrderSum here and OrderSumInternal ($9$) both start at 0 for a new opportunity.
            sQuery = StringFunctions.Replace(sQuery, "$3$", 0);
            sQuery = StringFunctions.Replace(sQuery, "$4$", DataTools.gsStr2Sql(Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod)));
            sQuery = StringFunctions.Replace(sQuery, "$5$", lDefaultRating);
            // EntryDate ($5a$) and OpportunityDate ($7$) both take the contact's ContactDate,
            // while CreationDate takes the current date and time.
            sQuery = StringFunctions.Replace(sQuery, "$5a$", DataTools.gsDate2Sql(oContact.get_Fields("ContactDate").dtValue));
            sQuery = StringFunctions.Replace(sQuery, "$6$", DataTools.gsDateTime2Sql(DateTime.Now));
            sQuery = StringFunctions.Replace(sQuery, "$6a$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
            sQuery = StringFunctions.Replace(sQuery, "$7$", DataTools.gsDate2Sql(oContact.get_Fields("ContactDate").dtValue));
            sQuery = StringFunctions.Replace(sQuery, "$8$", oClientInfo.oClientProperties.lDivisionNr);
            sQuery = StringFunctions.Replace(sQuery, "$9$", 0);
            sQuery = StringFunctions.Replace(sQuery, "$10$", oContact.get_Fields("AddressID").lValue);
            // A representative of 0 is written as SQL null rather than as the number 0.
            if (oContact.get_Fields("RepresentativeID").lValue == 0)
                sQuery = StringFunctions.Replace(sQuery, "$11$", "null");
            else
                sQuery = StringFunctions.Replace(sQuery, "$11$", oContact.get_Fields("RepresentativeID").lValue);
            if(lCustomerID == 0)
                sQuery = StringFunctions.Replace(sQuery, "$12$", "null");
            else
                sQuery = StringFunctions.Replace(sQuery, "$12$", lCustomerID);
            sQuery = StringFunctions.Replace(sQuery, "$13$", lSalesContactID);
            
            DataMethods2.glDBExecute(oClientInfo, sQuery);
            
            // Adding Partner of Contact 
            if (oContact.get_Item("ContactPartner").lValue != 0)
            {
                int lOpportunityContactID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOpportunityContacts");
                sQuery = "INSERT INTO tdSalesOpportunityContacts (SalesOpportunityContactID, OpportunityID, ContactID, ContactRoleName) VALUES (" + lOpportunityContactID + ", "+lOpportunityID+", "+ oContact.get_Item("ContactPartner").lValue + ", '')";
                DataMethods2.glDBExecute(oClientInfo, sQuery);
                
            }
            return lOpportunityID;
        }

        /// <summary>
        /// Returns true when the division has no creation rule or the order is not found.
        /// Otherwise, when IsSmaller is set, it is true only if the net sum is below Amount; when
        /// IsSmaller is not set, it is true only if the sum is above Amount. With Amount 1000 and a
        /// net sum of 1000, both branches return false.
        /// </summary>
        public static bool gbCheckAutoCreateOpportunity(ClientInfo oClientInfo, int lOrderID)
        {
            int lDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrders", "OrderID=" + lOrderID);
            Recordset oOppCreate = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOpportunityCreate", "DivisionNr=" + lDivisionNr);
            if (oOppCreate.EOF)
                return true;
            
            Recordset oOrder = DataMethods.grsGetDBRecordset(oClientInfo, "OrderSumGross,TaxSum,CurrUnit", "tdSalesOrders", "OrderID=" + lOrderID);
            if (oOrder.EOF)
                return true;
            
            // The net sum is gross minus tax; for example, a gross of 1190 and tax of 190 give
            // 1000.
            decimal cSum = oOrder.get_Item("OrderSumGross").cValue - oOrder.get_Item("TaxSum").cValue;
            // The amount is converted from the order's currency as of today before it is compared
            // with the rule's Amount.
            cSum = Currencies.gcCurrConvert(oClientInfo, cSum, DateTime.Today, oOrder.get_Item("CurrUnit").sValue, 0, "", 0, true);
            
            if (oOppCreate.get_Item("IsSmaller").bValue)
            {
                if (cSum < oOppCreate.get_Item("Amount").cValue)
                    return true;
                return false;
            }
            
            if (cSum > oOppCreate.get_Item("Amount").cValue)
                return true;
            return false;
        }
    }
}
