/*
 * Response carrying only a component state value of the Component.wfEnumComponentState enum.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseComponentState:SoapAPIResponse
	{
		public Component.wfEnumComponentState ComponentState;
	}
}
