/*
 * Wraps the shared permission checks for addresses and contacts behind one method per entity and
 * operation. Read, update and delete test the data permission on the item "BaseEdit_" plus the
 * entity name, and when a nonzero ID is passed they also require the entity permission for that
 * record. Insert takes no ID and tests the data permission alone. gNoAccessResponse replaces the
 * response body with the translated no-access text and closes the response.
 */
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
namespace dorrador.FrontendApp.AspTabletTools
{
    public class TabletPermissions
    {
        /// <summary>
        /// Passed to Dictionary.gsTranslate as the lookup text, so changing it changes which
        /// translation is found.
        /// </summary>
        static string msNoAccessResponseText = "Sie haben keine Berechtigung!";
        static string msAddressPermissionEntity = "Addresses";
        static string msContactPermissionEntity = "Contacts";
        /// <summary>
        /// Static initializers run in textual order, so the entity names must be declared above;
        /// this yields "BaseEdit_Addresses".
        /// </summary>
        static string msAddressPermissionItem = "BaseEdit_" + msAddressPermissionEntity;
        static string msContactPermissionItem = "BaseEdit_" + msContactPermissionEntity;
        public static string gsGetNoAccessResponseText(ClientInfo oClientInfo)
        {
            return Dictionary.gsTranslate(oClientInfo, msNoAccessResponseText);
        }

        public static void gNoAccessResponse(ClientInfo oClientInfo, HttpResponse oResponse)
        {
            // ClearContent discards body output buffered so far, Flush sends the message, and
            // Close ends the connection, so nothing written afterwards reaches the client.
            HttpResponse response = oResponse;
            response.ClearContent();
            response.Write(gsGetNoAccessResponseText(oClientInfo));
            response.Flush();
            response.Close();
        }
        /// <param name="lAddressID">AdressleID wenn angegeben, dann werden auch Entity Permissions ermittelt</param>
        public static bool gbAddressPermissionRead(ClientInfo oClientInfo, int lAddressID = 0)
        {
            // An ID of 0, the default, means no specific record, so only the general data
            // permission counts.
            if (lAddressID == 0)
                return Permissions.gbCheckDataPermissionRead(oClientInfo, msAddressPermissionItem, "");
            else
                return Permissions.gbCheckDataPermissionRead(oClientInfo, msAddressPermissionItem, "") &&
                    EntityPermissions.gbGetEntityPermission(oClientInfo, msAddressPermissionEntity, lAddressID, "");
        }

        public static bool gbAddressPermissionUpdate(ClientInfo oClientInfo, int lAddressID = 0)
        {
            if (lAddressID == 0)
                return Permissions.gbCheckDataPermissionUpdate(oClientInfo, msAddressPermissionItem, "");
            else
                return Permissions.gbCheckDataPermissionUpdate(oClientInfo, msAddressPermissionItem, "") &&
                    EntityPermissions.gbGetEntityPermission(oClientInfo, msAddressPermissionEntity, lAddressID, "");
        }
        public static bool gbAddressPermissionDelete(ClientInfo oClientInfo, int lAddressID = 0)
        {
            if (lAddressID == 0)
                return Permissions.gbCheckDataPermissionDelete(oClientInfo, msAddressPermissionItem, "");
            else
                return Permissions.gbCheckDataPermissionDelete(oClientInfo, msAddressPermissionItem, "") &&
                    EntityPermissions.gbGetEntityPermission(oClientInfo, msAddressPermissionEntity, lAddressID, "");
        }

        /// <summary>
        /// With no record yet there is no entity permission to check.
        /// </summary>
        public static bool gbAddressPermissionInsert(ClientInfo oClientInfo)
        {
            return Permissions.gbCheckDataPermissionInsert(oClientInfo, msAddressPermissionItem, "");
        }

        /// <param name="lContactID">KontaktID wenn angegeben, dann werden auch Entity Permissions ermittelt</param>
        public static bool gbContactPermissionRead(ClientInfo oClientInfo, int lContactID = 0)
        {
            // Same pattern as for addresses, using the "Contacts" entity and "BaseEdit_Contacts"
            // item.
            if (lContactID == 0)
                return Permissions.gbCheckDataPermissionRead(oClientInfo, msContactPermissionItem, "");
            else
                return Permissions.gbCheckDataPermissionRead(oClientInfo, msContactPermissionItem, "") &&
                    EntityPermissions.gbGetEntityPermission(oClientInfo, msContactPermissionEntity, lContactID, "");
        }

        public static bool gbContactPermissionUpdate(ClientInfo oClientInfo, int lContactID = 0)
        {
            if (lContactID == 0)
                return Permissions.gbCheckDataPermissionUpdate(oClientInfo, msContactPermissionItem, "");
            else
                return Permissions.gbCheckDataPermissionUpdate(oClientInfo, msContactPermissionItem, "") &&
                    EntityPermissions.gbGetEntityPermission(oClientInfo, msContactPermissionEntity, lContactID, "");
        }
        public static bool gbContactPermissionDelete(ClientInfo oClientInfo, int lContactID = 0)
        {
            // A nonzero lContactID additionally requires the entity permission for that contact.
            if (lContactID == 0)
                return Permissions.gbCheckDataPermissionDelete(oClientInfo, msContactPermissionItem, "");
            else
                return Permissions.gbCheckDataPermissionDelete(oClientInfo, msContactPermissionItem, "") &&
                    EntityPermissions.gbGetEntityPermission(oClientInfo, msContactPermissionEntity, lContactID, "");
        }

        /// <summary>
        /// Contact inserts check only the data permission on "BaseEdit_Contacts".
        /// </summary>
        public static bool gbContactPermissionInsert(ClientInfo oClientInfo)
        {
            return Permissions.gbCheckDataPermissionInsert(oClientInfo, msContactPermissionItem, "");
        }

    }
}
