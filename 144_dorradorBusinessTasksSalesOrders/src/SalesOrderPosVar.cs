/*
 * Holds one variant line of a sales order position as a dynamic property bag plus a list of serial
 * numbers, both created on first access, and renders them as one XML fragment.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Sales.Orders {
    public class SalesOrderPosVar {

		private DynamicObject moDynamic;
		private Collection mcolSerial;

		public DynamicObject oMember {
			get {
                if (moDynamic == null) moDynamic = new DynamicObject();
                return moDynamic;
			}
		}

        public Collection SerialNumbers {
            get {
                if (mcolSerial==null) mcolSerial = new Collection();
                return mcolSerial;
            }
        }

		/// <summary>
		/// Each member property becomes an element named after the property, with its value
		/// formatted by SalesOrderTools, and each serial number becomes a
		/// tdSalesOrderPosSerialNumbers element. All of them sit inside tdSalesOrderPosVariants,
		/// one per line.
		/// </summary>
		public string sXml() {
			FastString fs = new FastString();
            
			fs.bAppend("<tdSalesOrderPosVariants>" + StringFunctions.vbCrLf());
			foreach (DynamicObjectProperty oProp in oMember) {
				fs.bAppend("<" + oProp.sName + ">" + SalesOrderTools.gsFormatVariantValue(oProp.vntValue) + "</" + oProp.sName + ">" + StringFunctions.vbCrLf());
			}
            foreach(object serial in this.SerialNumbers) {
                fs.bAppend("<tdSalesOrderPosSerialNumbers>" + serial + "</tdSalesOrderPosSerialNumbers>" + StringFunctions.vbCrLf());                
            }
			fs.bAppend("</tdSalesOrderPosVariants>" + StringFunctions.vbCrLf());

			return fs.sString;
		}
	}
}
