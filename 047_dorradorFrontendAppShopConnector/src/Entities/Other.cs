// Helpers of the Magento connector that no part holds; only the called members.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Helper
{
    public static class MappingHelper
    {
        /// <summary>Sets the property sPropName of oObject from the text sValue (converted to its type) and returns oObject; null and an entry in sErrors when it can't.</summary>
        public static object moMapValue(object oObject, string sPropName, string sValue, ref List<string> sErrors)
        {
            var oProp = oObject?.GetType().GetProperty(sPropName);
            if (oProp == null)
            {
                sErrors.Add("Fehler beim Mapping von '" + sPropName + "'. Eigenschaft nicht gefunden.");
                return null;
            }
            try
            {
                Type t = Nullable.GetUnderlyingType(oProp.PropertyType) ?? oProp.PropertyType;
                oProp.SetValue(oObject, string.IsNullOrEmpty(sValue) && t != typeof(string) ? null : Convert.ChangeType(sValue, t, CultureInfo.InvariantCulture));
            }
            catch (Exception ex)
            {
                sErrors.Add("Fehler beim Mapping von '" + sPropName + "': " + ex.Message);
                return null;
            }
            return oObject;
        }
    }
}

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Tools { }
namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.ErrorHandling { }
namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Connector { }
