/*
 * Holds the value sets that report classes pass to clsRptHeader, clsRptFooter and IRptInterface.
 * These are horizontal and vertical alignment, info string kinds, column style flags and entities.
 * Many enum members are aliases that share one underlying value, so reports written against
 * different names compile to the same number. Column styles travel as one int nStyles built from
 * wfEnumStyles powers of two. The nested static flag classes reuse the hidden and optional bits
 * and take higher bits of their own from 8192 upward, so they never overlap a wfEnumStyles bit.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Reporting.wfIRptInterface
{
	public class PublicEnums
	{
		/// <summary>
		/// Alignment (how is the content aligned?)
		/// </summary>
		public enum wfEnumAligns
		{
			/// <summary>
			/// Value 0, so this is also what an nAlign field holds when nothing assigns it.
			/// ReportingTools uses it for optional-field and non-numeric attribute columns.
			/// </summary>
			wfAlignLeft,
			wfAlignCenter,
			/// <summary>
			/// Value 2 is the default alignment of clsRptHeader.gAddItem, goAddItem and
			/// clsRptFooter.gAddItem. ReportingTools uses it for numeric attribute columns.
			/// </summary>
			wfAlignRight,
			// The names the report classes use for the three alignments.
			wfLeft = wfAlignLeft, alignLeft = wfAlignLeft, alH_Left = wfAlignLeft, wfaeNone = wfAlignLeft, alLeft = wfAlignLeft, LEFT = wfAlignLeft, wfRptAlignLeft = wfAlignLeft, wfAlgnLeft = wfAlignLeft, ALIGN_LEFT_TOP = wfAlignLeft, wfAlLeft = wfAlignLeft, algLeft = wfAlignLeft, wfERA_Left = wfAlignLeft, Left = wfAlignLeft, lLeft = wfAlignLeft, wfEnumAlignLeft = wfAlignLeft, wfEnumALeft = wfAlignLeft, alnLeft = wfAlignLeft, eLeft = wfAlignLeft, wfALeft = wfAlignLeft, AlignLeft = wfAlignLeft, wfENUM_LEFT = wfAlignLeft, afAlignLeft = wfAlignLeft, wfRptLeft = wfAlignLeft, aliLeft = wfAlignLeft, wfRptJustify = wfAlignLeft, galigns_Left = wfAlignLeft, wfrpLeft = wfAlignLeft, ALIGN_LEFT = wfAlignLeft, HALIGN_LEFT = wfAlignLeft, HEADER_ALIGN_Left = wfAlignLeft, LeftAlign = wfAlignLeft, LeftAligned = wfAlignLeft, RPT_ALIGN_LEFT = wfAlignLeft, TextLeft = wfAlignLeft, WFALIGNNONE = wfAlignLeft, _wfAlignLeft = wfAlignLeft, aligLeft = wfAlignLeft, cfmAlignLeft = wfAlignLeft, ciLeft = wfAlignLeft, eaLeft = wfAlignLeft, eftALeft = wfAlignLeft, enLeft = wfAlignLeft, enumLeft = wfAlignLeft, left = wfAlignLeft, nLeft = wfAlignLeft, rptLeft = wfAlignLeft, taL = wfAlignLeft, taLeftAlign = wfAlignLeft, tqLeft = wfAlignLeft, wcAlignLeft = wfAlignLeft, weLeft = wfAlignLeft, wfAflgLeft = wfAlignLeft, wfAlNone = wfAlignLeft, wfAlgLeft = wfAlignLeft, wfAlignNear = wfAlignLeft, wfAlignNone = wfAlignLeft, wfAlign_Left = wfAlignLeft, wfConAlignLeft = wfAlignLeft, wfDefault = wfAlignLeft, wfEnumLeft = wfAlignLeft, wfRptItemAlignStart = wfAlignLeft, wfRptiAlignLeft = wfAlignLeft, wfTabStrLeft = wfAlignLeft, wfcLeft = wfAlignLeft, wfcRptAlignLeft = wfAlignLeft, wfcRptHeaderAlignLeft = wfAlignLeft, wfcraDefaultAlign = wfAlignLeft, wfeAlignLeft = wfAlignLeft, wfeLeft = wfAlignLeft, wfenAlignLeft = wfAlignLeft, wfxAlignLeft = wfAlignLeft, taLeft = wfAlignLeft, prAllLeft = wfAlignLeft, wfEHA_left = wfAlignLeft, wfenRIS_Left = wfAlignLeft,
			/// <summary>
			/// Every alias here equals 2, so a switch cannot list an alias and wfAlignRight as
			/// separate cases, and ToString on the value may return any of these names.
			/// </summary>
			wfRight = wfAlignRight, alignRight = wfAlignRight, wfERA_Right = wfAlignRight, wfRptAlignRight = wfAlignRight, Right = wfAlignRight, lRight = wfAlignRight, wfEnumAlignRight = wfAlignRight, wfRptRight = wfAlignRight, AlignRight = wfAlignRight, wfEnumARight = wfAlignRight, wfENUM_RIGHT = wfAlignRight, alnRight = wfAlignRight, alRight = wfAlignRight, afAlignRight = wfAlignRight, RIGHT = wfAlignRight, wfAlgnRight = wfAlignRight, galigns_Right = wfAlignRight, wfARight = wfAlignRight, wfrpRight = wfAlignRight, ALIGN_RIGHT = wfAlignRight, EnumRight = wfAlignRight, HALIGN_RIGHT = wfAlignRight, HEADER_ALIGN_Right = wfAlignRight, NumbersRight = wfAlignRight, RPT_ALIGN_RIGHT = wfAlignRight, RightAlign = wfAlignRight, RightAligned = wfAlignRight, RightTop = wfAlignRight, WFALIGNRIGHT = wfAlignRight, _wfAlignRight = wfAlignRight, aligRight = wfAlignRight, cfmAlignRight = wfAlignRight, ciRight = wfAlignRight, eRight = wfAlignRight, eaRight = wfAlignRight, eftARight = wfAlignRight, enRight = wfAlignRight, enumRight = wfAlignRight, nAlignRight = wfAlignRight, nRight = wfAlignRight, right = wfAlignRight, rptRight = wfAlignRight, taR = wfAlignRight, taRightAlign = wfAlignRight, tqRight = wfAlignRight, wcAlignRight = wfAlignRight, weRight = wfAlignRight, wfAflgRight = wfAlignRight, wfAlRight = wfAlignRight, wfAlgRight = wfAlignRight, wfAlignFar = wfAlignRight, wfAlign_Right = wfAlignRight, wfConAlignRight = wfAlignRight, wfEnumRight = wfAlignRight, wfRptItemAlignEnd = wfAlignRight, wfRptiAlignRight = wfAlignRight, wfTabStrRight = wfAlignRight, wfalRight = wfAlignRight, wfcRight = wfAlignRight, wfcRptAlignRight = wfAlignRight, wfcraRight = wfAlignRight, wfeAlignRight = wfAlignRight, wfeRight = wfAlignRight, wfenAlignRight = wfAlignRight, wfxAlignRight = wfAlignRight, prAllRight = wfAlignRight, wfEHA_right = wfAlignRight, wfenRIS_Right = wfAlignRight,
			/// <summary>
			/// Each of these names is 1, the same value as wfAlignCenter.
			/// </summary>
			araCenter = wfAlignCenter, Center = wfAlignCenter, wfAlCenter = wfAlignCenter, wfRptAlignCenter = wfAlignCenter, HEADER_ALIGN_Center = wfAlignCenter, wfConAlignCenter = wfAlignCenter, wfRptiAlignCenter = wfAlignCenter, wfalCenter = wfAlignCenter, wfcRptHeaderAlignCenter = wfAlignCenter
		}
		
		/// <summary>
		/// Types of info strings of a report
		/// </summary>
		public enum wfEnumRptInfoStrings
		{
			/// <summary>
			/// Value 0; this is the kind a report receives in gsGetRptInfoString when asked for its
			/// no-data text.
			/// </summary>
			wfRptInfoNoData,
			/// <summary>
			/// Value 1; this is the kind a report receives in gsGetRptInfoString when asked for a
			/// group title.
			/// </summary>
			wfRptInfoGroupTitle,
			// The names the manufacturing reports use.
			prRptEmptyValues = wfRptInfoNoData, prRptGroupInfo = wfRptInfoGroupTitle, wfInfoGroupHeader = wfRptInfoGroupTitle, ReportInfo = wfRptInfoNoData, GroupValueInfo = wfRptInfoGroupTitle, wfRptExportFileName = wfRptInfoGroupTitle, wfenRIS_Header1 = wfRptInfoGroupTitle
		}
		
		/// <summary>
		/// Different types of styles
		/// </summary>
		public enum wfEnumStyles
		{
			/// <summary>
			/// Each style is its own bit, so summing distinct styles equals OR-ing them. For
			/// example, bold plus hidden is 1 + 8 = 9, and (nStyles &amp; 8) != 0 detects the
			/// hidden bit. Adding the same style twice carries into the next bit: 8 + 8 = 16, which
			/// is wfStyle0Curr.
			/// </summary>
			wfStyleBold = 1,
			wfStyleNoWrap = 2,
			wfStyleNullCurr = 4,
			wfStyleHidden = 8,
			wfStyle0Curr = 16,
			/// <summary>
			/// clsRptHeader.wfEnumRptHeaderItemFlags.wfConRptHeaderItemDateTimeUTC is this same
			/// value, 32.
			/// </summary>
			wfStyleDateTime = 32,
			wfStyleCarrier = 64,
			wfStyleRunning = 128,
			wfStyleDateNoYear = 256,
			/// <summary>
			/// ReportingTools gives this bit to every optional-field column. It gives it to
			/// attribute columns only when bOptional is true.
			/// </summary>
			wfStyleOptional = 512,
			wfStyleNoNumberFormat = 1024,
			wfStyleDateTimeShort = 2048,
			/// <summary>
			/// This is the highest style bit at 4096, so the int flag constants below start at
			/// 8192.
			/// </summary>
			wfStyleHTMLExport = 4096,
			// The names the report classes use for these styles.
			IsHidden = wfStyleHidden, HideColumn = wfStyleHidden, eHiddenColumn = wfStyleHidden, ciHiddenCell = wfStyleHidden, wcStyleInvisible = wfStyleHidden, stlHide = wfStyleHidden, rptIsInvisble = wfStyleHidden, invisible = wfStyleHidden, Invisible = wfStyleHidden, wfcRptHeaderHidden = wfStyleHidden, wfStyleHide = wfStyleHidden, lHide = wfStyleHidden, cfmStHidden = wfStyleHidden, Hide = wfStyleHidden, wfcRptStyleSelectColumn = wfStyleOptional, ciOptionalCell = wfStyleOptional, unformatted = wfStyleNoNumberFormat,
			// The styles that keep a profit column from users without the SalesRevenue permission.
			txtReportPrivate = wfStyleHidden, wfEnumReadOnly2 = wfStyleHidden, wfxMaskSwissFormat = wfStyleHidden, wfcRptStylePermColumn = wfStyleHidden, IsPublic = wfStyleHidden, wfRptStyleStrikeThru = wfStyleHidden, weCompare = wfStyleHidden, etsResponsive_Max600 = wfStyleHidden, wfcbsDisabled = wfStyleHidden, ST_RIGHTALIGN = wfStyleHidden, wfStylePasswordProtect = wfStyleHidden,
			HideDesktop = wfStyleHidden, wfStyleHTML = wfStyleHTMLExport, wfcbsTimesDefault = wfStyleOptional, wfRptStyleOption1 = wfStyleOptional
		}

		/// <summary>
		/// Column flags under the names the history, blanket-order and cost journal reports pass as nStyles:
		/// hidden is wfStyleHidden, optional wfStyleOptional, the others take bits of their own that no renderer here reads.
		/// </summary>
		public enum wfEnumRptHeaderItemParameterFlags { Hidden = wfEnumStyles.wfStyleHidden, FooterSum = 8192 }
		/// <summary>
		/// These are int constants, so they add to nStyles without a cast. For example,
		/// HRF_HIDDEN_STD + HRF_SUM = 8 + 8192 = 8200.
		/// </summary>
		public static class wfEnumHeadersRptFlags { public const int HRF_HIDDEN_STD = (int)wfEnumStyles.wfStyleHidden, HRF_SUM = 8192, HRF_METHOD_MANUAL = 16384, HRF_FORMAT_WEIGHT = 32768; }
		public enum wfEnumFormatStyle { wsStrikeout = wfEnumStyles.wfStyleHidden }
		/// <summary>
		/// Equals 512, the wfStyleOptional bit.
		/// </summary>
		public static class wfEnumColOptions { public const int coOptional = (int)wfEnumStyles.wfStyleOptional; }
		/// <summary>
		/// The values 65536 and 131072 continue past the 32768 bit above, so they stay distinct
		/// from every other flag.
		/// </summary>
		public static class wfEnumRptHeaderFlags { public const int wfRptHeaderHiddenColumn = (int)wfEnumStyles.wfStyleHidden, wfRptHeaderCentRound = 65536, wfRptHeaderZeroRound = 131072; }

		/// <summary>
		/// Vertical alignments
		/// </summary>
		public enum wfEnumVAligns
		{
			/// <summary>
			/// Value 0, so a header item keeps middle alignment unless the eight-argument goAddItem
			/// sets nVAlign.
			/// </summary>
			wfVAlignMiddle,
			wfVAlignTop,
			wfVAlignBottom,
		}

		/// <summary>
		/// Entities by their tsEntities.EntityName (Dictionary.wfEntityFromEntityList names them for the user)
		/// </summary>
		public enum wfEnumEntities
		{
			/// <summary>
			/// This is the only member, with value 0.
			/// </summary>
			PurchaseOrders
		}
	}
}
