using System;
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.Updates.General.SmartReportTools
{
	/// <summary>
	/// The parts of 071's SmartReportTools (Permissions, SectionTools, FieldTools, FormatTools) that
	/// the SmartReport save and delete handlers call. 071 references 144, which references this
	/// part, so it cannot be referenced here: its classes are named by assembly and type and the
	/// calls bound when they run, as 091's LateCall does; ref arguments come back.
	/// </summary>
	internal static class LateCall
	{
		const string sAspReports = "dorrador.FrontendSystem.AspReports";

		internal static Type goType(string sClass)
		{
			return Type.GetType(sAspReports + ".SmartReportTools+" + sClass + ", " + sAspReports, true);
		}

		internal static object goStatic(string sClass, string sMethod, bool[] abCopyBack, object[] aArgs)
		{
			return NewLateBinding.LateGet(null, goType(sClass), sMethod, aArgs, null, null, abCopyBack);
		}
	}

	internal static class Permissions
	{
		/// <summary>The rights the handlers ask for: edit is 071's WritePermission, Read its ReadPermission.</summary>
		internal enum SmartReportPermissions { ewfSmartReportEdit, Read }

		internal static bool gbIsAdminUser(ClientInfo oClientInfo)
		{
			return (bool)LateCall.goStatic("Permissions", "gbIsAdminUser", null, new object[] { oClientInfo });
		}

		internal static bool gbCheckPermission(ClientInfo oClientInfo, int lReportID, SmartReportPermissions nPermission)
		{
			object oPermission = Enum.Parse(LateCall.goType("Permissions+SmartReportPermissions"), nPermission == SmartReportPermissions.Read ? "ReadPermission" : "WritePermission");
			return (bool)LateCall.goStatic("Permissions", "gbCheckPermission", null, new object[] { oClientInfo, lReportID, oPermission, "" });
		}
	}

	internal static class SectionTools
	{
		internal static int glCopySection(ClientInfo oClientInfo, int lTargetReportID, int lTargetParentSectionID, int lSourceSectionID, bool bCopyFields, bool bTryCopyFieldFormats)
		{
			return (int)LateCall.goStatic("SectionTools", "glCopySection", null, new object[] { oClientInfo, lTargetReportID, lTargetParentSectionID, lSourceSectionID, bCopyFields, bTryCopyFieldFormats });
		}
	}

	internal static class FieldTools
	{
		internal static void gReplaceSectionIdInDatacode(ref string sValue, int lStartIndex, ref Dictionary<int, int> oDictSectionIDs)
		{
			object[] aArgs = { sValue, lStartIndex, oDictSectionIDs };
			LateCall.goStatic("FieldTools", "gReplaceSectionIdInDatacode", new[] { true, false, true }, aArgs);
			sValue = (string)aArgs[0];
			oDictSectionIDs = (Dictionary<int, int>)aArgs[2];
		}

		internal static bool gbSetFieldTextValue(ClientInfo oClientInfo, int lReportID, int lFieldID, string sLanguageID, string sTextName, string sValue)
		{
			return (bool)LateCall.goStatic("FieldTools", "gbSetFieldTextValue", null, new object[] { oClientInfo, lReportID, lFieldID, sLanguageID, sTextName, sValue });
		}
	}

	internal static class FormatTools
	{
		internal static int glCreateNewFormat(ClientInfo oClientInfo, int lReportID, string sNewFormatName, int lSourceFormatID)
		{
			return (int)LateCall.goStatic("FormatTools", "glCreateNewFormat", null, new object[] { oClientInfo, lReportID, sNewFormatName, lSourceFormatID });
		}
	}
}
