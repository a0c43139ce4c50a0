/*
 * LINQ helpers for report layout. One formats decimals as CSS percent or centimetre text with a
 * dot as the decimal separator. The others pick or order a report's sections by type and position.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;

namespace dorrador.FrontendSystem.AspReports
{
    public static class SmartReportExtensions
    {
        public static string gsToPerc(this decimal mmValue)
        {
            // Replacing the comma keeps the CSS valid under cultures with a decimal comma. For
            // example, 12.5 gives "12.5%".
            return Math.Round(mmValue, 10).ToString().Replace(",", ".") + "%";
        }

        public static string gsToCm(this decimal mmValue)
        {
            // The input is in millimetres and is divided by 10. For example, 25 gives "2.5cm".
            return (Math.Round(mmValue, 10) / 10).ToString().Replace(",", ".") + "cm";
        }

        /// <summary>
        /// Keeps only the sections of the given type and orders them by lPosIndex. The flag only
        /// reverses that order.
        /// </summary>
        public static List<ReportSection> goGetSections(this List<ReportSection> oSections, wfReportSectionTypes SectionType, bool bDescendingSort = false)
        {
            if (bDescendingSort)
                return oSections.Where(oSection => oSection.SectionType == SectionType).OrderByDescending(x => x.lPosIndex).ToList();
            else
                return oSections.Where(oSection => oSection.SectionType == SectionType).OrderBy(x => x.lPosIndex).ToList();
        }

        /// <summary>
        /// Supports Sort-Index and PosIndex
        /// </summary>
        /// <param name="oSections"></param>
        /// <param name="bDescendingPosIndex"></param>
        /// <returns></returns>
        public static List<ReportSection> goSortSections(this List<ReportSection> oSections, bool bDescendingPosIndex = false)
        {
            // lFixSortIndex is always sorted ascending, and only the lPosIndex tie-break follows
            // the flag. Sections equal on both keys keep their input order.
            if (bDescendingPosIndex)
                return oSections.OrderBy(x => x.lFixSortIndex).ThenByDescending(y => y.lPosIndex).ToList();
            else
                return oSections.OrderBy(x => x.lFixSortIndex).ThenBy(y => y.lPosIndex).ToList();
        }
    }
}
