/*
 * Holds PDF bytes in a plain auto-property rather than in the oDyn bag.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class SalesOrderPDF : TypedObject
    {

        #region --- Properties ---

        public byte[] PDF { get; set; }

        #endregion
    }
}
