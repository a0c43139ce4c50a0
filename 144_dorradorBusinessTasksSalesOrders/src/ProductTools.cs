using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// Product look-ups of the sales documents.
    /// </summary>
    public class ProductTools
    {
        /// <summary>
        /// The product's state (tdProducts.ProductState, a tdProductStates.StateID); 0 when none.
        /// </summary>
        public static int glGetProductState(ClientInfo oClientInfo, int lProductID)
        {
            return DataMethods.glGetDBValuePQ(oClientInfo, "ProductState", "tdProducts", "ProductID=@ProductID", new QueryParams("ProductID", lProductID), 0);
        }
    }
}
