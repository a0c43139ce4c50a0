/*
 * Converts between JSON text and the program's Recordset and DynamicObject types using Json.NET.
 * Recordsets and objects are written out as compact JSON, and JSON objects or arrays of objects
 * are read back as DynamicObject property bags.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class JSONTools
    {
        public static string gsObjectToJson(object oValue)
        {
            // Formatting.None gives single-line output, and StringEnumConverter writes enums as
            // their names instead of numbers.
            var sJSON = JsonConvert.SerializeObject(oValue, Formatting.None, new StringEnumConverter());

            return sJSON;
        }

        public static string gsRecordsetToJSON(Recordset oRS, int lRecordCount = -1)
        {
            var oResultBox = new List<Dictionary<string, object>>();

            // Reads from the current position to EOF and leaves the recordset there; an empty
            // recordset yields [].
            while (!oRS.EOF)
            {
                Dictionary<string, object> oResultRow = new Dictionary<string, object>();

                foreach (Field oField in oRS.Fields)
                    oResultRow.Add(oField.Name, oField.Value);

                // The default -1 leaves RecordCount out, while any value of zero or more is
                // repeated on every row.
                if (lRecordCount >= 0)
                    oResultRow.Add("RecordCount", lRecordCount);

                oResultBox.Add(oResultRow);

                oRS.MoveNext();
            }

            return gsObjectToJson(oResultBox);
        }

        public static DynamicObject goJSONToDynamicObject(string sJSON)
        {
            // Because the value type is object, nested objects and arrays stay as Json.NET tokens
            // and numbers come back as long or double.
            var dictDeserialized = JsonConvert.DeserializeObject<Dictionary<string, object>>(sJSON);
            DynamicObject oDynreturn = new DynamicObject();

            foreach (var kvp in dictDeserialized)
                oDynreturn.set_Prop(kvp.Key, kvp.Value);

            return oDynreturn;
        }

        public static List<DynamicObject> glstJSONArrayToListOfDynamicObject(string sJSON)
        {
            // Expects a top-level array of objects, and each one becomes a DynamicObject in the
            // same order.
            var dictDeserialized = JsonConvert.DeserializeObject<List<Dictionary<string, object>>>(sJSON);
            List<DynamicObject> lstDynreturn = new List<DynamicObject>();

            foreach (var lstValue in dictDeserialized)
            {
                DynamicObject oDynRow = new DynamicObject();
                foreach (var kvp in lstValue)
                    oDynRow.set_Prop(kvp.Key, kvp.Value);

                lstDynreturn.Add(oDynRow);
            }

            return lstDynreturn;
        }
    }
}
