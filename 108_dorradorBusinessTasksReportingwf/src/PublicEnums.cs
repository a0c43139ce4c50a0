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
			wfAlignLeft,
			wfAlignCenter,
			wfAlignRight,
			// The names the report classes use for the three alignments.
			wfLeft = wfAlignLeft, wfaeNone = wfAlignLeft, alLeft = wfAlignLeft, LEFT = wfAlignLeft, wfRptAlignLeft = wfAlignLeft, wfAlgnLeft = wfAlignLeft, ALIGN_LEFT_TOP = wfAlignLeft, wfAlLeft = wfAlignLeft, algLeft = wfAlignLeft, wfERA_Left = wfAlignLeft, Left = wfAlignLeft, lLeft = wfAlignLeft, wfEnumAlignLeft = wfAlignLeft, wfEnumALeft = wfAlignLeft, alnLeft = wfAlignLeft, eLeft = wfAlignLeft, wfALeft = wfAlignLeft, AlignLeft = wfAlignLeft, wfENUM_LEFT = wfAlignLeft, afAlignLeft = wfAlignLeft, wfRptLeft = wfAlignLeft, aliLeft = wfAlignLeft, wfRptJustify = wfAlignLeft, galigns_Left = wfAlignLeft, wfrpLeft = wfAlignLeft,
			wfRight = wfAlignRight, wfERA_Right = wfAlignRight, wfRptAlignRight = wfAlignRight, Right = wfAlignRight, lRight = wfAlignRight, wfEnumAlignRight = wfAlignRight, wfRptRight = wfAlignRight, AlignRight = wfAlignRight, wfEnumARight = wfAlignRight, wfENUM_RIGHT = wfAlignRight, alnRight = wfAlignRight, alRight = wfAlignRight, afAlignRight = wfAlignRight, RIGHT = wfAlignRight, wfAlgnRight = wfAlignRight, galigns_Right = wfAlignRight, wfARight = wfAlignRight, wfrpRight = wfAlignRight,
			araCenter = wfAlignCenter, Center = wfAlignCenter, wfAlCenter = wfAlignCenter, wfRptAlignCenter = wfAlignCenter
		}
		
		/// <summary>
		/// Types of info strings of a report
		/// </summary>
		public enum wfEnumRptInfoStrings
		{
			wfRptInfoNoData,
			wfRptInfoGroupTitle,
		}
		
		/// <summary>
		/// Different types of styles
		/// </summary>
		public enum wfEnumStyles
		{
			wfStyleBold = 1,
			wfStyleNoWrap = 2,
			wfStyleNullCurr = 4,
			wfStyleHidden = 8,
			wfStyle0Curr = 16,
			wfStyleDateTime = 32,
			wfStyleCarrier = 64,
			wfStyleRunning = 128,
			wfStyleDateNoYear = 256,
			wfStyleOptional = 512,
			wfStyleNoNumberFormat = 1024,
			wfStyleDateTimeShort = 2048,
			wfStyleHTMLExport = 4096
		}

		/// <summary>
		/// Vertical alignments
		/// </summary>
		public enum wfEnumVAligns
		{
			wfVAlignMiddle,
			wfVAlignTop,
			wfVAlignBottom,
		}
	}
}
