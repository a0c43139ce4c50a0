namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the information of webshop product documents.
    /// </summary>
    public class WebshopProductDocument
    {
        /// <summary>
        /// Contains a webshop product document object.
        /// </summary>
        public Document Document;

        /// <summary>
        /// Contains the sort key of the webshop product document.
        /// </summary>
        public int SortKey;
    }
}
