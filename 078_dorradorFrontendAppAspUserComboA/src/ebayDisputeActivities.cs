/*
 * Holds several combo providers, each handing the ref lists straight to one lookup method of the
 * Ebay ToolFunctions class. The lookups cover second-chance durations, dispute activities, reasons
 * and explanations, countries, currencies, shipping carriers and sites. None of the eight classes
 * uses sParams. Each returns true on success and, on an exception, logs the message through
 * LogSysEvent and rethrows it. ebaySites additionally puts a blank entry with value -1 at the
 * front.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Ebay;
using dorrador.FrontendSystem.AspTools;
using ToolFunctions = dorrador.BusinessTasks.Sales.Ebay.ToolFunctions;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    /// <summary>
    /// Fills the lists with second-chance durations; the content and format come entirely from
    /// ToolFunctions.gGetSecondChanceDurations.
    /// </summary>
    public class ebaySecondChanceDurations : IAspUserCombo
    {

        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                // The caller's strings are passed by ref, so the helper decides whether they are
                // replaced or extended.
                ToolFunctions.gGetSecondChanceDurations(oClientInfo, ref sDescriptions, ref sValues);
                return true;

            }
            catch (Exception e)
            {
                // The log text is prefixed with the interface method name and a line break, the
                // same as in the other providers.
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }

        }

    }

    /// <summary>
    /// Fills the lists with dispute activities from ToolFunctions.gGetDisputeActivities.
    /// </summary>
    public class ebayDisputeActivities : IAspUserCombo
    {

        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                ToolFunctions.gGetDisputeActivities(oClientInfo, ref sDescriptions, ref sValues);
                return true;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }

        }

    }

    /// <summary>
    /// Fills the lists with dispute reasons from ToolFunctions.gGetDisputeReasons.
    /// </summary>
    public class ebayDisputeReasons : IAspUserCombo
    {

        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                ToolFunctions.gGetDisputeReasons(oClientInfo, ref sDescriptions, ref sValues);
                return true;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }

        }

    }

    /// <summary>
    /// Fills the lists with dispute explanations from ToolFunctions.gGetDisputeExplanations.
    /// </summary>
    public class ebayDisputeExplanations : IAspUserCombo
    {

        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                ToolFunctions.gGetDisputeExplanations(oClientInfo, ref sDescriptions, ref sValues);
                return true;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }

        }

    }

    /// <summary>
    /// Fills the lists with countries.
    /// </summary>
    public class ebayCountries : IAspUserCombo
    {

        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                // Unlike most providers here, the country lookup receives no ClientInfo, so its
                // result does not depend on the client context passed in.
                ToolFunctions.gGetCountries(ref sDescriptions, ref sValues);
                return true;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }

        }

    }

     /// <summary>
     /// Fills the lists with currencies from ToolFunctions.gGetCurrencies.
     /// </summary>
     public class ebayCurrencies : IAspUserCombo
    {

        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                ToolFunctions.gGetCurrencies(oClientInfo, ref sDescriptions, ref sValues);
                return true;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }

        }

    }

     /// <summary>
     /// Fills the lists with shipping carriers from ToolFunctions.gGetEbayShippingCarriers.
     /// </summary>
     public class ebayShippingCarrier: IAspUserCombo
     {

         public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
         {
             try
             {
                 ToolFunctions.gGetEbayShippingCarriers(oClientInfo , ref sDescriptions, ref sValues);
                 return true;

             }
             catch (Exception e)
             {
                 oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                 throw e;
             }

         }

     }

     /// <summary>
     /// Fills the lists with sites and adds a blank choice in front.
     /// </summary>
     public class ebaySites : IAspUserCombo
     {

         public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
         {
             try
             {
                 ToolFunctions.gGetSites(ref sDescriptions, ref sValues);
                 // Prepends an empty description with the value -1. For example, descriptions
                 // "A;B" with values "1;2" become ";A;B" and "-1;1;2", so the first choice is
                 // blank and carries -1.
                 sDescriptions = ";" + sDescriptions;
                 sValues = "-1;" + sValues;
                 return true;

             }
             catch (Exception e)
             {
                 oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                 throw e;
             }

         }

     }  
}
