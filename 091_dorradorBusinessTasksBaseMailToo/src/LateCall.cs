using System;
using Microsoft.VisualBasic.CompilerServices;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.MailTools
{
	/// <summary>
	/// Calls into parts built on top of this one (CRM marketing, printing, reports). They reference
	/// this assembly, so it cannot reference them: it names them by assembly and type, as the
	/// framework's CreateObject rows do, and binds the call when it runs. Arguments flagged in
	/// abCopyBack come back in aArgs (ref parameters).
	/// </summary>
	internal static class LateCall
	{
		internal const string sCRMMarketing = "dorrador.BusinessTasks.CRM.Marketing";
		// 104 CRM.Marketing is built into 144's assembly (Sales.Orders).
		internal const string sCRMMarketingAssembly = "dorrador.BusinessTasks.Sales.Orders";
		internal const string sPrint = "dorrador.FrontendApp.Print";
		internal const string sAspReports = "dorrador.FrontendSystem.AspReports";
		internal const string sOrderTools = "dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1";

		internal static object goStatic(string sAssembly, string sType, string sMethod, params object[] aArgs)
		{
			return goStaticRef(sAssembly, sType, sMethod, null, aArgs);
		}

		internal static object goStaticRef(string sAssembly, string sType, string sMethod, bool[] abCopyBack, object[] aArgs)
		{
			return NewLateBinding.LateGet(null, Type.GetType(sType + ", " + sAssembly, true), sMethod, aArgs, null, null, abCopyBack);
		}

		internal static object goEnum(string sAssembly, string sType, string sMember)
		{
			return Enum.Parse(Type.GetType(sType + ", " + sAssembly, true), sMember);
		}

		internal static object goNew(string sAssembly, string sType)
		{
			return BasicFunctions.CreateObject(sAssembly, sType);
		}

		internal static object goCall(object oInstance, string sMember, params object[] aArgs)
		{
			return NewLateBinding.LateGet(oInstance, null, sMember, aArgs, null, null, null);
		}
	}
}
