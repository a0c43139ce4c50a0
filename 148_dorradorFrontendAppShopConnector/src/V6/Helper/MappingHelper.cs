using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Helper
{
    /// <summary>Sets a mapped field on an entity by the name of its member or of its field in the shop.</summary>
    public static class MappingHelper
    {
        /// <summary>The entity with the value, converted to the member's type; null (and an error) when it has no such member.</summary>
        public static T moMapValue<T>(T oEntity, string sKey, string sValue, ref List<string> sErrors)
        {
            PropertyInfo oProperty = typeof(T).GetProperties().FirstOrDefault(p => string.Equals(p.Name, sKey, StringComparison.OrdinalIgnoreCase)
                || string.Equals(p.GetCustomAttribute<JsonPropertyAttribute>()?.PropertyName, sKey, StringComparison.OrdinalIgnoreCase));
            if (oProperty == null || !oProperty.CanWrite)
            {
                sErrors.Add("Feld '" + sKey + "' ist im Shop nicht bekannt.");
                return default(T);
            }
            Type oType = Nullable.GetUnderlyingType(oProperty.PropertyType) ?? oProperty.PropertyType;
            oProperty.SetValue(oEntity, oType == typeof(object) ? sValue : Convert.ChangeType(sValue, oType, CultureInfo.InvariantCulture));
            return oEntity;
        }
    }
}
