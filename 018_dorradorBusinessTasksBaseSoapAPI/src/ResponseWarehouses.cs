/*
 * Response type that carries a list of Warehouse objects; the list is null until assigned.
 */
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseWarehouses : SoapAPIResponse
    {
        public List<Warehouse> Warehouses;
    }
}
