/*
 * Maps the current user's edition onto product variants and a window caption, all built on the
 * Editions checks. The small variant needs the exact edition "KFM1". The branch variant needs FIL
 * without WWS1. bFactory is simply the case where neither of the other two applies.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Permissions
{
    public class EditionTools
    {
        public static bool bSmall(ClientInfo oClientInfo)
        {
            if (Editions.gsGetUserEdition(oClientInfo) == "KFM1") return true;
            return false;
        }

        public static bool bKaufmann(ClientInfo oClientInfo)
        {
            return Editions.gbCheckUserEditions(oClientInfo, "KFM");
        }

        public static bool bFiliale(ClientInfo oClientInfo)
        {
            return Editions.gbCheckUserEditions(oClientInfo, "FIL") && !Editions.gbCheckUserEditions(oClientInfo, "WWS1");
        }

        public static bool bFactory(ClientInfo oClientInfo)
        {
            return !bKaufmann(oClientInfo) && !bFiliale(oClientInfo);
        }

        /// <summary>
        /// The size suffix is chosen by edition bits, with the larger one tested first. For
        /// example, user edition KFM6 passes KFM4 (4 &amp; 6 = 4) and gets " large". KFM3 fails
        /// KFM4 (4 &amp; 3 = 0) but passes KFM2 (2 &amp; 3 = 2) and gets " medium".
        /// </summary>
        public static string sCaption(ClientInfo oClientInfo, bool bWithEdition = true)
        {
            string sReturn = "";

            if (bKaufmann(oClientInfo))
            {
                sReturn = "dorrador.GO";
                if (bWithEdition)
                {
                    if (Editions.gbCheckUserEditions(oClientInfo, "KFM4")) sReturn += " large";
                    else if (Editions.gbCheckUserEditions(oClientInfo, "KFM2")) sReturn += " medium";
                    else sReturn += " small";
                }
            }
            else if (bFiliale(oClientInfo)) sReturn = "webstore.example";
            else sReturn = "dorrador";
        
            return sReturn;
        }

    }
}
