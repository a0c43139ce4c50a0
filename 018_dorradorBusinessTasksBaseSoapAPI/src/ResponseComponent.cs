/*
 * Response carrying a single Component in a public field.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseComponent:SoapAPIResponse 
	{
		public Component Component;
	}
}
