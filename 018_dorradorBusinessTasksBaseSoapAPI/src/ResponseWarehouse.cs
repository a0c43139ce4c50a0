/*
 * Response type that carries one Warehouse in a public field.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseWarehouse : SoapAPIResponse
    {
        public Warehouse Warehouse;
    }
}
