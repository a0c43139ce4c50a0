/*
 * Response carrying a single Product in a public field.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseProduct:SoapAPIResponse 
	{
		public Product Product;
	}
}
