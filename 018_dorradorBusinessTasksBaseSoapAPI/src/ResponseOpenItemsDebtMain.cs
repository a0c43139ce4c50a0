/*
 * Response carrying OpenItemDebtMain entries; the list is null until assigned.
 */
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseOpenItemsDebtMain : SoapAPIResponse
    {
        public List<OpenItemDebtMain> OpenItemsDebtMain;
    }
}
