/*
 * Loads one report section's layout and data-source settings from the database and fetches its
 * data, cached on the first successful load. It also measures the section's height when fields
 * grow with their content, and renders it as an absolutely positioned HTML div. bInit must run
 * first: it fills the fields that grsGetData, mLoadFields and bDraw read, and for a section that
 * references another report's section by GUID it takes most layout and data settings from that
 * section. Fields are created on first access to oFields. A typical render calls grsGetData,
 * optionally gbCheckShowCondition and gCalcSectionHeightInMM, then bDraw once per row, column or
 * page. bDraw also writes a table-row copy of the output to the report's osExcel buffer outside
 * design mode.
 */
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspReports
{
    /// <summary>
    /// One section of a SmartReport; sections compare equal by lSectionID through the overloaded
    /// operators.
    /// </summary>
    public class ReportSection
    {
        private dorrador.Sys.Data.ClientInfo moClientInfo;
        private int mlSectionID;
        private int mlFixSortIndex;
        private string msSectionDesc;
        private int mlParentSectionID;
        private int mlPosIndex;
        private decimal mcSectionHeightInMM;
        private dorrador.FrontendSystem.AspReports.wfReportSectionTypes mSectionType;
        private string msDataSource;
        private string msDataSourceParams;
        /// <summary>
        /// Filled by grsGetData with the source kind and name, for example "SQL Datasource, " plus
        /// the source name.
        /// </summary>
        private string msDataSourceInfo = "";
        /// <summary>
        /// Parsed in bInit from the part of the DataSource column before the first ';'; it keeps
        /// its default when that column has no ';'.
        /// </summary>
        private dorrador.FrontendSystem.AspReports.wfReportDataSourceTypes mDataSourceType;
        /// <summary>
        /// Cache for grsGetData; once it holds a recordset, later calls return it without querying
        /// again.
        /// </summary>
        private dorrador.Sys.Data.Recordset mrsDataRecordset;
        private string msGroupColumn;
        private string msSectionTypeDesc;
        private int mlColumnCount;
        private dorrador.FrontendSystem.AspReports.wfReportSectionRowCountType mRowCountType;
        private int mlMaxRowCount;
        private int mlShowConditionID;
        private bool mbInvertShowCondition;
        /// <summary>
        /// Semicolon-separated list of background colors read from the ColorRotation column.
        /// </summary>
        private string msColorRotation;
        /// <summary>
        /// Lazily split form of msColorRotation, built once by asColorRotation.
        /// </summary>
        private string[] masColorRoation = null;
        /// <summary>
        /// Starts true; only the multi-column branch of bDraw sets it, true only after the last
        /// column of a row is drawn.
        /// </summary>
        private bool mbHeightWasUsed = true;
        /// <summary>
        /// Counts every bDraw call since the last mResetDrawCount and picks the column slot in
        /// multi-column layouts.
        /// </summary>
        private int mlDrawCount;
        /// <summary>
        /// Counts only complete draws (bIncomplete false), so a section drawn in pieces keeps one
        /// rotation color.
        /// </summary>
        private int mlColorRotationCount = 0;
        private dorrador.FrontendSystem.AspReports.SmartReport moReport;
        /// <summary>
        /// Built on first read of oFields by mLoadFields and then reused.
        /// </summary>
        private System.Collections.Generic.List<dorrador.FrontendSystem.AspReports.ReportField> moListFields;
        private bool mbPageBreak;
        private bool mbPageBreakConditionInvert;
        private bool mbIsMainDataSource;
        private int mlPageBreakConditionID;
        /// <summary>
        /// Height in mm used when drawing; bInit sets it to the designed height, and
        /// gCalcSectionHeightInMM may grow it for dynamic fields.
        /// </summary>
        public decimal cCalculatedSectionHeight { get; set; }
        public bool bIncomplete { get; set; }
        public bool bInvertShowCondition
        {
            get
            {
                return mbInvertShowCondition;
            }
        }
        public int lShowConditionID
        {
            get
            {
                return mlShowConditionID;
            }
        }
        /// <summary>
        /// True when at least one field has a splitting type other than None; reading it loads the
        /// fields.
        /// </summary>
        public bool bFieldSplitting
        {
            get
            {
                return oFields.Exists(new System.Predicate<dorrador.FrontendSystem.AspReports.ReportField>((dorrador.FrontendSystem.AspReports.ReportField x) => x.SplittingType != wfFieldSplittingType.None));
            }
        }
        /// <summary>
        /// Requires a splitting field whose bHTMLContainsFF is set; that flag is only set by
        /// gCalcSectionHeightInMM, so the result depends on that having run for the current data.
        /// </summary>
        public bool bFieldWithForcedPageBreak
        {
            get
            {
                return oFields.Exists(new System.Predicate<dorrador.FrontendSystem.AspReports.ReportField>((dorrador.FrontendSystem.AspReports.ReportField x) => x.bHTMLContainsFF && x.SplittingType != wfFieldSplittingType.None));
            }
        }
        /// <summary>
        /// Fields with Dynamic or MinHeight height types make gCalcSectionHeightInMM measure
        /// content instead of keeping the designed height.
        /// </summary>
        public bool bHasDynamicFieldHeights
        {
            get
            {
                return oFields.Exists(new System.Predicate<dorrador.FrontendSystem.AspReports.ReportField>((dorrador.FrontendSystem.AspReports.ReportField x) => x.HeightType == dorrador.FrontendSystem.AspReports.wfFieldHeightType.Dynamic || x.HeightType == dorrador.FrontendSystem.AspReports.wfFieldHeightType.MinHeight));
            }
        }
        /// <summary>
        /// Loads on demand; for a referenced section without read permission mLoadFields returns
        /// before building the list, so this stays null and each read tries again.
        /// </summary>
        public System.Collections.Generic.List<dorrador.FrontendSystem.AspReports.ReportField> oFields
        {
            get
            {
                if (moListFields == null)
                    mLoadFields();

                return moListFields;
            }
        }
        /// <summary>
        /// Null until grsGetData has stored a recordset.
        /// </summary>
        public dorrador.Sys.Data.Recordset rsDataRecordset
        {
            get
            {
                return mrsDataRecordset;
            }
        }
        public string sDataSourceInfo
        {
            get
            {
                return msDataSourceInfo;
            }
        }
        public int lPageBreakConditionID
        {
            get
            {
                return mlPageBreakConditionID;
            }
        }
        public bool bPageBreak
        {
            get
            {
                return mbPageBreak;
            }
        }
        public bool bPageBreakConditionInvert
        {
            get
            {
                return mbPageBreakConditionInvert;
            }
        }
        public bool bIsMainDataSource
        {
            get
            {
                return mbIsMainDataSource;
            }
            set
            {
                mbIsMainDataSource = value;
            }
        }
        public int lMaxRowCount
        {
            get
            {
                return mlMaxRowCount;
            }
        }
        public dorrador.FrontendSystem.AspReports.wfReportSectionRowCountType RowCountType
        {
            get
            {
                return mRowCountType;
            }
        }
        public bool bHeightWasUsed
        {
            get
            {
                return mbHeightWasUsed;
            }
        }
        /// <summary>
        /// The trailing ';' is trimmed before splitting, so "red;blue;" gives two entries, not
        /// three with an empty last one.
        /// </summary>
        public string[] asColorRotation
        {
            get
            {
                if (masColorRoation == null)
                {
                    masColorRoation = msColorRotation.TrimEnd(';').Split(';');
                }
                return masColorRoation;
            }
        }
        public int lColumnCount
        {
            get
            {
                return mlColumnCount;
            }
        }
        /// <summary>
        /// Reset only through mResetDrawCount; bDraw increments it.
        /// </summary>
        public int lDrawCount
        {
            get
            {
                return mlDrawCount;
            }
        }
        public string sSectionDesc
        {
            get
            {
                return msSectionDesc;
            }
            set
            {
                msSectionDesc = value;
            }
        }
        public decimal cSectionHeightInMM
        {
            get
            {
                return mcSectionHeightInMM;
            }
            set
            {
                mcSectionHeightInMM = value;
            }
        }
        public dorrador.FrontendSystem.AspReports.SmartReport oReport
        {
            get
            {
                return moReport;
            }
        }
        public int lParentSectionID
        {
            get
            {
                return mlParentSectionID;
            }
        }
        public int lPosIndex
        {
            get
            {
                return mlPosIndex;
            }
        }
        public int lSectionID
        {
            get
            {
                return mlSectionID;
            }
        }
        public string sDataSource
        {
            get
            {
                return msDataSource;
            }
        }
        public string sDataSourceParams
        {
            get
            {
                return msDataSourceParams;
            }
        }
        /// <summary>
        /// When set, grsGetData uses this XML as the data-source parameters instead of the designer
        /// or client-value parameters.
        /// </summary>
        public string sFixDataSourceParamsXML { get; set; }
        public dorrador.FrontendSystem.AspReports.wfReportDataSourceTypes DatasourceType
        {
            get
            {
                return mDataSourceType;
            }
        }
        public dorrador.FrontendSystem.AspReports.wfReportSectionTypes SectionType
        {
            get
            {
                return mSectionType;
            }
        }
        public int lFixSortIndex
        {
            get
            {
                return mlFixSortIndex;
            }
        }
        public string sSectionTypeDesc
        {
            get
            {
                return msSectionTypeDesc;
            }
        }
        public string sGroupColumn
        {
            get
            {
                return msGroupColumn;
            }
        }
        public string sGUID { get; private set; }
        public string sReferenceGUID { get; private set; }
        /// <summary>
        /// Report ID of the section found by sReferenceGUID; bInit sets it to 0 first and fills it
        /// only when that section exists.
        /// </summary>
        public int lReportIdOfReferencedSection { get; private set; }
        /// <summary>
        /// Set when the current client lacks read permission on the referenced report; height and
        /// field loading then skip the referenced content.
        /// </summary>
        public bool bNoReadPermissionOnReferencedSection { get; private set; }
        public bool bFixSortDirection { get; private set; }
        public string sFixSortColumn { get; private set; }
        /// <summary>
        /// Reads the section row joined with its type row by SectionID and copies the columns by
        /// position, so the order in sFields must match the frs indexes used below. Returns false
        /// only when a reference GUID points to no section; a missing own row still returns true
        /// with the fields left at their defaults.
        /// </summary>
        public bool bInit(dorrador.Sys.Data.ClientInfo oClientInfo, int lSectionID, dorrador.FrontendSystem.AspReports.SmartReport oReport)
        {
            moClientInfo = oClientInfo;
            mlSectionID = lSectionID;
            moReport = oReport;
            dorrador.Sys.Data.QueryParams oQP = new dorrador.Sys.Data.QueryParams();
            oQP.AddParam("SectionID", lSectionID);
            // Index map: 0 desc, 1 height, 2 pos, 3 type, 4 parent, 5 data source, 6 params, 7
            // type desc, 8 fix sort index, 9 group column, 10 colors, 11 columns, 12 row-count
            // type, 13 max rows, 14–16 page break, 17–18 show condition, 19 main source, 20 GUID,
            // 21 reference GUID, 22 report ID, 23–24 fixed sort.
            string sFields = "S.SectionDesc, S.SectionHeight, S.PosIndex, S.SectionType, S.ParentSectionID, S.DataSource, S.DataSourceParams, T.TypeDesc," +
                             "T.FixSortIndex, S.GroupColumn, S.ColorRotation, S.ColumnCount, S.RowCountType, S.MaxRowCount, S.PageBreak, S.PageBreakCondition, S.PageBreakConditionInvert," +
                             "S.ShowConditionID, S.Invert, S.IsMainDataSource, S.GUID,S.ReferenceGUID,S.ReportID,S.FixSortColumn,S.FixSortDirection";
            string sTables = "tdSmartReportSections S INNER JOIN tdSmartReportSectionTypes T ON T.TypeID=S.SectionType";
            dorrador.Sys.Data.FastRecordset frs = dorrador.Sys.Data.DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, sFields, sTables, "SectionID=@SectionID", oQP, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!frs.EOF)
            {
                mlPosIndex = frs[2].lValue;
                mSectionType = (dorrador.FrontendSystem.AspReports.wfReportSectionTypes)frs[3].lValue;
                msSectionDesc = frs[0].sValue;
                mcSectionHeightInMM = frs[1].cValue;
                // The calculated height starts at the designed height so bDraw works even when
                // gCalcSectionHeightInMM is never called.
                cCalculatedSectionHeight = mcSectionHeightInMM;
                mlParentSectionID = frs[4].lValue;
                msSectionTypeDesc = frs[7].sValue;
                mlFixSortIndex = frs[8].lValue;
                msGroupColumn = frs[9].sValue;
                msColorRotation = frs[10].sValue;
                mlColumnCount = frs[11].lValue;
                mRowCountType = (dorrador.FrontendSystem.AspReports.wfReportSectionRowCountType)frs[12].lValue;
                mlMaxRowCount = frs[13].lValue;
                mbPageBreak = frs[14].bValue;
                mlPageBreakConditionID = frs[15].lValue;
                mbPageBreakConditionInvert = frs[16].bValue;
                mlShowConditionID = frs[17].lValue;
                mbInvertShowCondition = frs[18].bValue;
                mbIsMainDataSource = frs[19].bValue;
                this.sGUID = frs[20].sValue;
                this.sReferenceGUID = frs[21].sValue;
                // Reset here and filled only from the referenced row further down.
                this.lReportIdOfReferencedSection = 0;
                this.sFixSortColumn = frs[23].sValue;
                this.bFixSortDirection = frs[24].bValue;

                // The column holds "type;name", so for example "2;Orders" gives the type cast from
                // 2 and the source name "Orders"; without a ';' both stay unchanged.
                string sData = frs[5].sValue;
                if (!string.IsNullOrEmpty(sData) && sData.Contains(";"))
                {
                    mDataSourceType = (dorrador.FrontendSystem.AspReports.wfReportDataSourceTypes)(short)dorrador.Sys.Tools.DataTypeFunctions.glCInt(sData.Split(';')[0]);
                    msDataSource = sData.Split(';')[1];
                }

                // For a referenced section the same query runs by GUID, and frs now points at the
                // referenced row for the rest of this method.
                if (!string.IsNullOrEmpty(this.sReferenceGUID))
                {
                    frs = dorrador.Sys.Data.DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, sFields, sTables, "GUID=@GUID", new dorrador.Sys.Data.QueryParams("GUID", this.sReferenceGUID), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (frs.EOF)
                        return false;

                    this.lReportIdOfReferencedSection = frs[22].lValue;

                    // Without read permission on the referenced report, none of its settings are
                    // copied; only the height is forced.
                    if (!dorrador.FrontendSystem.AspReports.SmartReportTools.Permissions.gbCheckPermission(oClientInfo, this.lReportIdOfReferencedSection, dorrador.FrontendSystem.AspReports.SmartReportTools.Permissions.SmartReportPermissions.ReadPermission, ""))
                    {
                        this.bNoReadPermissionOnReferencedSection = true;
                        if (oReport.bDesignMode)
                        {
                            // 15 mm in design mode leaves room for the red notice that bDraw
                            // writes for such sections; outside design mode the section takes no
                            // space.
                            this.mcSectionHeightInMM = 15;
                            cCalculatedSectionHeight = 15;
                        }
                        else
                        {
                            this.mcSectionHeightInMM = 0;
                            cCalculatedSectionHeight = 0;
                        }
                    }
                    else
                    {
                        // With permission, height, grouping, colors, columns, row limits, page
                        // break, show condition, data source and fixed sort come from the
                        // referenced row; description, position, type, parent and GUID stay from
                        // this section's own row.
                        this.bNoReadPermissionOnReferencedSection = false;
                        this.mcSectionHeightInMM = frs[1].cValue;
                        cCalculatedSectionHeight = mcSectionHeightInMM;
                        this.msGroupColumn = frs[9].sValue;
                        this.msColorRotation = frs[10].sValue;
                        this.mlColumnCount = frs[11].lValue;
                        this.mRowCountType = (dorrador.FrontendSystem.AspReports.wfReportSectionRowCountType)frs[12].lValue;
                        this.mlMaxRowCount = frs[13].lValue;
                        this.mbPageBreak = frs[14].bValue;
                        this.mlPageBreakConditionID = frs[15].lValue;
                        this.mbPageBreakConditionInvert = frs[16].bValue;
                        this.mlShowConditionID = frs[17].lValue;
                        this.mbInvertShowCondition = frs[18].bValue;
                        sData = frs[5].sValue;
                        if (!string.IsNullOrEmpty(sData) && sData.Contains(";"))
                        {
                            mDataSourceType = (dorrador.FrontendSystem.AspReports.wfReportDataSourceTypes)(short)dorrador.Sys.Tools.DataTypeFunctions.glCInt(sData.Split(';')[0]);
                            msDataSource = sData.Split(';')[1];
                        }
                        this.sFixSortColumn = frs[23].sValue;
                        this.bFixSortDirection = frs[24].bValue;
                    }
                }
                // frs is the referenced row when a reference GUID is set, so the parameters come
                // from that section in that case and from this section's own row otherwise.
                msDataSourceParams = frs[6].sValue;
            }
            return true;
        }
        /// <summary>
        /// Returns the cached recordset if one exists; otherwise resolves the row limit and
        /// parameters, loads data from the configured source kind, stores it and raises the
        /// LoadDataSource after event. Failures are added to moClientInfo.oErrors rather than
        /// thrown. Early null returns store nothing and raise no event, and a null result is not
        /// cached, so a later call queries again.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetData(int lRowCount)
        {
            if (this.rsDataRecordset != null)
                return this.rsDataRecordset;

            // Outside design mode the lRowCount argument is replaced: a per-report forced maximum
            // wins, otherwise the section's row-count type decides.
            if (oReport.bDesignMode == false)
            {
                if (!string.IsNullOrEmpty(this.sFixDataSourceParamsXML))
                {
                    this.msDataSourceInfo = "";
                }
                lRowCount = dorrador.Sys.Data.ClientValues.glGetClientValue(moClientInfo, "SmartReportDataForceMaxRowCount_" + oReport.lReportID, 0);
                if (lRowCount <= 0)
                {
                    switch (this.mRowCountType)
                    {
                        case dorrador.FrontendSystem.AspReports.wfReportSectionRowCountType.DynamicRowCount:
                            // DynamicRowCount reads a per-section client value; FixMaxRowCount
                            // uses the designed maximum. Any other type leaves the forced value,
                            // which is 0 or less here.
                            lRowCount = dorrador.Sys.Data.ClientValues.glGetClientValue(moClientInfo, "SmartReportDataMaxRowCount_" + this.lSectionID, 0);

                            break;
                        case dorrador.FrontendSystem.AspReports.wfReportSectionRowCountType.FixMaxRowCount:
                            lRowCount = this.lMaxRowCount;
                            break;
                    }
                }
            }

            // Without a child section of type Position under this one, only one row is fetched,
            // whatever the limit computed above.
            if (oReport.ReportSections.Any(x => x.lParentSectionID == this.lSectionID && x.SectionType == wfReportSectionTypes.Position) == false)
                lRowCount = 1;

            Recordset rsData = null;

            // Calls from the web portal only accept non-SQL sources that are listed with IsAllowed
            // = -1 for their type and ID; SQL sources are checked in their own branch.
            if (oReport.bCallFromWebportal)
            {
                if (this.DatasourceType != wfReportDataSourceTypes.SQLDataSource)
                {
                    if (!dorrador.Sys.Data.DataMethods.gbDBExists(this.moClientInfo, "1", "tdSmartReportWPDataSources", "IsAllowed = -1 AND DataSourceType=" + (short)this.DatasourceType + " AND DataSourceID=" + this.sDataSource.gs2Sql(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                        return null;
                }
            }

            string sParams = string.Empty;
            // Parameter priority: fixed XML first, then the designer's stored parameters in design
            // mode or when the report asks for them, else the client value saved for this section.
            if (string.IsNullOrEmpty(this.sFixDataSourceParamsXML))
            {
                if (this.oReport.bDesignMode || this.oReport.bUseDesignerDataSourceParams)
                    sParams = this.msDataSourceParams;
                else
                    sParams = dorrador.Sys.Data.ClientValues.gsGetClientValue(moClientInfo, "SmartReportDataParams_" + this.lSectionID, "");
            }
            else
                sParams = this.sFixDataSourceParamsXML;

            if (this.DatasourceType == wfReportDataSourceTypes.UserDataView)
            {
                int lDataViewID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(this.sDataSource);
                // A non-numeric or zero data-view ID ends the load with null.
                if (lDataViewID == 0)
                    return null;

                dorrador.Sys.DataViews.DataView oDataView = new dorrador.Sys.DataViews.DataView();

                // A positive limit fetches only the first page of that size; 0 or less reads all
                // rows.
                if (lRowCount > 0)
                {
                    oDataView.lPage = 1;
                    oDataView.lPageSize = lRowCount;
                }

                // The data view receives the parameters through the ReportParams client value; it
                // is cleared first so a previous section's parameters are not reused, and in
                // design mode it stays empty.
                ClientValues.gbClearClientValue(moClientInfo, "ReportParams");
                if (this.oReport.bDesignMode == false)
                    ClientValues.gbSetClientValue(moClientInfo, "ReportParams", sParams);

                if (oDataView.bInit(moClientInfo, lDataViewID))
                {
                    // Selects all fields of the data view before reading.
                    dorrador.Sys.DataViews.DataViewTools.gbSetDataViewFieldsAll(moClientInfo, oDataView, lDataViewID, "*");

                    if (oDataView.bReadData(moClientInfo))
                        rsData = oDataView.rsData;
                    else
                        moClientInfo.oErrors.bAdd("Beim Laden der Daten (DataView) ist ein Fehler aufgetreten." +
                                                  dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                                  "Eventuell existiert das angegebene DataView auf diesem Server nicht." +
                                                  dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                                  "Sektion: " + this.msSectionDesc +
                                                  " / DataView ID: " + this.sDataSource);
                }
                else
                    moClientInfo.oErrors.bAdd("Beim Laden der Daten (DataView) ist ein Fehler aufgetreten." +
                                              dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                              "Eventuell existiert das angegebene DataView auf diesem Server nicht." +
                                              dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                              "Sektion: " + this.msSectionDesc +
                                              " / DataView ID: " + this.sDataSource);



                this.msDataSourceInfo = "DataView, ";
                this.msDataSourceInfo += string.IsNullOrEmpty(oDataView.sUserDataViewDesc) ? "" : oDataView.sUserDataViewDesc;
            }
            else if (this.DatasourceType == wfReportDataSourceTypes.ReportDataSource)
            {
                string sReportName = this.sDataSource;
                Sys.Data.QueryParams oQP = new Sys.Data.QueryParams("RPTName", sReportName);
                // The report name must exist in tsReportingPage, or no data is returned.
                if (string.IsNullOrEmpty(sReportName) || !dorrador.Sys.Data.DataMethods.gbDBExistsPQ(moClientInfo, "*", "tsReportingPage", "ReportingName=@RPTName", oQP, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    return null;

                // Names also found in tsReportingPageStd load through the standard-report helper;
                // others go through a generated report page object.
                if (dorrador.Sys.Data.DataMethods.gbDBExistsPQ(moClientInfo, "*", "tsReportingPageStd", "ReportingName=@RPTName", oQP, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    rsData = dorrador.FrontendSystem.AspReports.SmartReportTools.DataTools.grsGetStdReportRecordset(moClientInfo, sReportName, sParams, lRowCount);
                else
                {
                    dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface oIRpt = dorrador.FrontendSystem.AspReports.SmartReportTools.goGenerateReportPageObject(moClientInfo, sReportName);
                    if (oIRpt == null)
                    {
                        moClientInfo.oErrors.bAdd("Beim Laden der Daten (Berichts Datenquelle) ist ein Fehler aufgetreten." +
                                                  dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                                  "Das Report-Object konnte nicht erzeugt werden." +
                                                  dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                                  "Sektion: " + this.msSectionDesc +
                                                  " / Bericht: " + this.sDataSource);
                        return null;
                    }

                    // Adds a REPORT element carrying the report name as the first child of
                    // DlgParams, so "<DlgParams><X/>" becomes
                    // "<DlgParams><REPORT>name</REPORT><X/>".
                    if (!string.IsNullOrEmpty(sParams))
                        sParams = sParams.Replace("<DlgParams>", "<DlgParams><REPORT>" + sReportName + "</REPORT>");

                    // The page size is passed through the session cache before the header and body
                    // are requested, which is why this call comes first.
                    this.moClientInfo.oSessionCache.gbSetValue("System", "MainSettings", "ReportPageSize", lRowCount);
                    oIRpt.goGetRptHeader(this.moClientInfo, sParams);
                    // The last argument is 1 when a row limit applies and -1 when all rows are
                    // wanted.
                    rsData = oIRpt.grsGetRptBody(this.moClientInfo, sParams, lRowCount > 0 ? 1 : -1);
                    if (rsData != null)
                        rsData.MoveFirst();
                }
            }
            else if (this.DatasourceType == wfReportDataSourceTypes.SQLDataSource)
            {
                if (oReport.bCallFromWebportal)
                {
                    // From the web portal, a SQL source must be named and have AllowWebportal set
                    // in tdSmartReportSQLDataSource.
                    if (string.IsNullOrEmpty(this.sDataSource) || !dorrador.Sys.Data.DataMethods.gbGetDBValue(moClientInfo, "AllowWebportal", "tdSmartReportSQLDataSource", "SourceName=" + this.sDataSource.gs2Sql(), false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                        return null;
                }

                // Dialog-format XML is converted before the query is built.
                if (!string.IsNullOrEmpty(sParams))
                    sParams = dorrador.Sys.Xml.XmlFunctions.gsXmlConvertFromDialog(sParams);

                // The query text is built from the source name, parameters, print language and the
                // fixed sort column and direction.
                string sSQL = dorrador.FrontendSystem.AspReports.SmartReportTools.DataTools.gsGetSQLSourceQuery(moClientInfo, this.sDataSource, sParams, this.oReport.sPrintLanguage, this.sFixSortColumn, this.bFixSortDirection);
                if (!string.IsNullOrEmpty(sSQL))
                {
                    try
                    {
                        // A positive limit reads page 1 with that many rows; otherwise the whole
                        // result is read.
                        if (lRowCount > 0)
                            rsData = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(moClientInfo, 1, lRowCount, sSQL);
                        else
                            rsData = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSQL);
                    }
                    catch
                    {
                        // Any exception from the query is turned into a report error and rsData
                        // stays null.
                        moClientInfo.oErrors.bAdd("Fehlerhafte System SQL Datenquelle!" +
                                                  dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                                  "Die Abfrage konnte nicht ausgeführt werden (Ereignisanzeige)." +
                                                  dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                                  "Sektion: " + this.msSectionDesc +
                                                  " / Datenquelle: " + this.sDataSource);
                    }
                }
                else
                    moClientInfo.oErrors.bAdd("Beim Laden der Daten (System SQL Datenquelle) ist ein Fehler aufgetreten. Das Query-Statement konnte nicht erzeugt werden." +
                                              dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                              "Sektion: " + this.msSectionDesc +
                                              " / Datenquelle: " + this.sDataSource);

                this.msDataSourceInfo = "SQL Datasource, ";
                this.msDataSourceInfo += this.sDataSource;
            }
            else if (this.DatasourceType == wfReportDataSourceTypes.BusinessObject)
            {
                try
                {
                    // The info text starts before the call, so after a failure it still shows the
                    // source kind without the name.
                    this.msDataSourceInfo = "BusinessObject, ";
                    rsData = dorrador.FrontendSystem.AspReports.BusinessObjectData.oRsGetData(this.moClientInfo, this.sDataSource, sParams, this.oReport, lRowCount);
                    this.msDataSourceInfo += this.sDataSource;
                }
                catch
                {
                    moClientInfo.oErrors.bAdd("Beim Laden der Daten (Business-Objekt) ist ein Fehler aufgetreten." +
                                              dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                              "Sektion: " + this.msSectionDesc +
                                              " / Datenquelle: " + this.sDataSource);
                }
            }

            // In design mode an empty recordset gets one row so fields can show placeholders; text
            // columns show "{index&nbsp;name}", date and time columns 1900-01-01, and all others
            // 1.
            if (rsData != null && rsData.EOF && this.oReport.bDesignMode)
            {
                rsData.AddNew();

                if (!this.oReport.bDontAddDummyRecordSetValues)
                {
                    foreach (dorrador.Sys.Data.Field oField in rsData.Fields)
                    {
                        if (oField.Type == dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfText)
                            rsData[oField.Name].Value = "{" + oField.Index + "&nbsp;" + oField.Name + "}";
                        else if (oField.Type == dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDate || oField.Type == dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfTime)
                            rsData[oField.Name].Value = new System.DateTime(1900, 1, 1);
                        else
                            rsData[oField.Name].Value = 1;
                    }
                }
            }

            // The parameters actually used are kept, replacing the designer value for later reads
            // of sDataSourceParams.
            this.msDataSourceParams = sParams;
            this.mrsDataRecordset = rsData;

            // The after event gets the report, section, source type and name, parameter XML and
            // the recordset, keyed by "type;source name".
            var oInfo = new Sys.Tools.DynamicObject();
            oInfo.set_Prop("Report", oReport);
            oInfo.set_Prop("ReportSection", this);
            oInfo.set_Prop("DataSourceType", this.DatasourceType);
            oInfo.set_Prop("DataSourceName", this.sDataSource);
            oInfo.set_Prop("ParamsXML", sParams);
            oInfo.set_Prop("rsData", rsData);
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(moClientInfo, "SmartReports", "LoadDataSource", ((short)this.DatasourceType) + ";" + this.sDataSource, oInfo);

            return rsData;
        }
        /// <summary>
        /// Lets the report restart column and draw counting, for example before a new layout pass.
        /// </summary>
        internal void mResetDrawCount()
        {
            mlDrawCount = 0;
        }
        /// <summary>
        /// Builds moListFields from the field rows ordered by top then left. For a referenced
        /// section the fields of the section with that GUID are loaded, and without read permission
        /// the method returns before querying, leaving the list empty. Each field object is created
        /// from its component and class name; creation errors are logged and reported, and fields
        /// whose bInit fails are left out.
        /// </summary>
        private void mLoadFields()
        {
            dorrador.FrontendSystem.AspReports.ReportField oReportField = null;

            if (moListFields == null)
            {
                moListFields = new System.Collections.Generic.List<dorrador.FrontendSystem.AspReports.ReportField>();
                dorrador.Sys.Data.FastRecordset frs = null;
                dorrador.Sys.Data.QueryParams oParams = new dorrador.Sys.Data.QueryParams();
                oParams.AddParam("SectionID", lSectionID);
                oParams.AddParam("GUID", sReferenceGUID);
                // Both parameters are always added, but each query uses only one of them.
                if (!string.IsNullOrEmpty(sReferenceGUID))
                {
                    if (!this.bNoReadPermissionOnReferencedSection)
                        frs = dorrador.Sys.Data.DataMethods.gfrsGetFastRecordsetPQ(this.moClientInfo, "F.FieldID, FT.BusinessComponent, FT.BusinessTaskFullName",
                                                                                 "tdSmartReportFields F INNER JOIN tdSmartReportSections S ON S.SectionID=F.SectionID LEFT JOIN tdSmartReportFieldTypes FT ON F.FieldType=FT.TypeID",
                                                                                 "S.GUID=@GUID", oParams, "", "F.FieldTop,F.FieldLeft", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    else
                        return;
                }
                else
                    frs = dorrador.Sys.Data.DataMethods.gfrsGetFastRecordsetPQ(this.moClientInfo, "F.FieldID, FT.BusinessComponent, FT.BusinessTaskFullName",
                                                                                 "tdSmartReportFields F LEFT JOIN tdSmartReportFieldTypes FT ON F.FieldType=FT.TypeID",
                                                                                 "SectionID=@SectionID", oParams, "", "F.FieldTop,F.FieldLeft", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!frs.EOF)
                {
                    oReportField = null;
                    try
                    {
                        // Columns 1 and 2 give the component and full type name from the
                        // left-joined field type row.
                        oReportField = (dorrador.FrontendSystem.AspReports.ReportField)dorrador.Sys.Tools.BasicFunctions.CreateObject(frs[1].sValue, frs[2].sValue);
                    }
                    catch (System.Exception e)
                    {
                        moClientInfo.LogSysEvent(e.Message);

                        moClientInfo.oErrors.bAdd("Fehler beim Erstellen eines Feld-Objects." +
                                                    dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                                    "Feld ID: " + frs[0].sValue + " / Feld Komponente: " + (frs[2].sValue.bIsNullOrEmpty() ? "UNBEKANNT!" : frs[2].sValue) +
                                                    dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                                                    "Meldung: " + e.Message);
                    }
                    if (oReportField != null)
                    {
                        // The field is initialised with this section as its owner before it joins
                        // the list.
                        if (oReportField.bInit(moClientInfo, frs[0].lValue, this))
                            moListFields.Add(oReportField);
                    }
                    frs.MoveNext();
                }
                frs.Close();
            }
        }
        /// <summary>
        /// Draws all fields of the section by passing a null field list to the main overload.
        /// </summary>
        public bool bDraw(ref dorrador.Sys.Tools.FastString osReport, decimal cTopInMM = 0, dorrador.Sys.Data.Recordset rsData = null, dorrador.Sys.Tools.DynamicObject oDynAggregatedValues = null)
        {
            return bDraw(ref osReport, null, cTopInMM, rsData, oDynAggregatedValues);
        }
        /// <summary>
        /// Writes one section div into osReport at cTopInMM, using cCalculatedSectionHeight and the
        /// section's color rotation and column layout, then appends each field's HTML.
        /// oDrawableFields limits drawing to a subset, for example the remaining fields of a split
        /// section. Always returns true.
        /// </summary>
        public bool bDraw(ref dorrador.Sys.Tools.FastString osReport, System.Collections.Generic.List<dorrador.FrontendSystem.AspReports.ReportField> oDrawableFields, decimal cTopInMM = 0, dorrador.Sys.Data.Recordset rsData = null, dorrador.Sys.Tools.DynamicObject oDynAggregatedValues = null)
        {
            var oInfo = new Sys.Tools.DynamicObject();
            oInfo.set_Prop("oSection", this);
            oInfo.set_Prop("rsData", rsData);
            oInfo.set_Prop("oDynAggregatedValues", oDynAggregatedValues);
            oInfo.set_Prop("osReport", osReport);
            // Handlers of the before event receive the section, data, aggregates and output buffer
            // in oInfo.
            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(this.oReport.oClientInfo, "SmartReports", "DrawSection", this.oReport.lReportID.ToString(), oInfo);

            // Counted before the style is built, so the first draw has mlDrawCount 1 and uses
            // column slot 0.
            mlDrawCount++;

            if (bIncomplete == false)
                mlColorRotationCount++;

            string sSectionStyle;
            string sColor = string.Empty;
            sSectionStyle = "style=\"overflow:hidden;position: absolute; height:" + cCalculatedSectionHeight.gsToCm() + ";";
            if (cTopInMM > 0)
                sSectionStyle += "top: " + cTopInMM.gsToCm() + ";";
            if (asColorRotation.Length > 0)
            {
                // Color index cycles with complete draws: with "red;blue", draws 1, 2, 3 use red,
                // blue, red.
                sColor = asColorRotation[(mlColorRotationCount - 1) % asColorRotation.Length];
                if (!string.IsNullOrEmpty(sColor))
                    sSectionStyle += "background-color: " + sColor + ";";
            }
            if (this.lColumnCount > 1)
            {
                // With margins the column width is the net width divided evenly in mm; without
                // margins each column gets an equal percentage.
                if (this.oReport.ReportBorderLeftInMM > 0 || this.oReport.ReportBorderRightInMM > 0)
                    sSectionStyle += "width: " + (this.oReport.ReportNetWidthInMM / this.lColumnCount).gsToCm() + ";";
                else
                    sSectionStyle += "width: " + (System.Convert.ToDecimal(100.0 / this.lColumnCount)).gsToPerc() + ";";

                // Example with 3 columns, net width 180 mm and left margin 15 mm: draws 1, 2, 3
                // start at 15, 75 and 135 mm, and only draw 3 sets bHeightWasUsed, so the height
                // is consumed once per filled row.
                decimal cLeft = this.oReport.ReportNetWidthInMM / this.lColumnCount * ((mlDrawCount - 1) % this.lColumnCount) + this.oReport.ReportBorderLeftInMM;
                mbHeightWasUsed = (mlDrawCount % this.lColumnCount == 0);
                sSectionStyle += "left: " + System.Math.Round(cLeft, 10).gsToCm() + ";";
            }
            else if (this.oReport.ReportBorderLeftInMM > 0 || this.oReport.ReportBorderRightInMM > 0)
            {
                sSectionStyle += "left: " + this.oReport.ReportBorderLeftInMM.gsToCm() + ";";
                sSectionStyle += "width: " + this.oReport.ReportNetWidthInMM.gsToCm() + ";";
            }
            else
                sSectionStyle += "width: 100%;";

            sSectionStyle += "\"";

            osReport.bAppend("<div id=\"ReportSection_" + this.lSectionID + "\" " + sSectionStyle);

            // Outside design mode every drawn section also becomes a row in the Excel copy of the
            // report.
            if (!this.oReport.bDesignMode)
                this.oReport.osExcel.bAppend("<tr>");


            // Design mode adds attributes the designer reads back, such as ID, description, height
            // with '.' as decimal point and whether it renders from top or bottom.
            if (this.oReport.bDesignMode)
            {
                if (this.SectionType == dorrador.FrontendSystem.AspReports.wfReportSectionTypes.Position)
                    osReport.bAppend(" BGColor=\"" + sColor + "\" ");
                osReport.bAppend(" SectionID=\"" + lSectionID + "\" ");
                osReport.bAppend(" SectionDesc=\"" + System.Web.HttpUtility.HtmlEncode(sSectionDesc) + "\" ");
                osReport.bAppend(" SectionHeight=\"" + cSectionHeightInMM.ToString().Replace(",", ".") + "\" ");
                if (this.SectionType == dorrador.FrontendSystem.AspReports.wfReportSectionTypes.LastPageFooter ||
                    this.SectionType == dorrador.FrontendSystem.AspReports.wfReportSectionTypes.PageFooter)
                    osReport.bAppend(" RenderFrom=\"BOTTOM\" ");
                else
                    osReport.bAppend(" RenderFrom=\"TOP\" ");
                osReport.bAppend(" SectionTop=\"" + cTopInMM.ToString().Replace(",", ".") + "\" ");

                // Referenced sections carry their GUID, source report ID and a title saying they
                // cannot be edited here.
                if (!string.IsNullOrEmpty(this.sReferenceGUID))
                {
                    osReport.bAppend(" SectionReferenceGUID=\"" + this.sReferenceGUID + "\" ");
                    osReport.bAppend(" title=\"Diese Sektion wurde von einem externen Bericht referenziert und kann hier nicht geändert werden.\" ");
                    osReport.bAppend(" ReportIdOfReferencedSection=\"" + this.lReportIdOfReferencedSection + "\" ");
                }
            }
            osReport.bAppend(">");

            if (this.bNoReadPermissionOnReferencedSection && this.oReport.bDesignMode)
                osReport.bAppend("<div style='position: absolute; top: 0.2cm; left: 0.2cm; color: red;' >" + dorrador.Sys.Main.Dictionary.gsTranslate(this.oReport.oClientInfo, "Sie haben keine Leseberechtigung für den Bericht, aus welchem diese Sektion referenziert wurde.") + "</div>");

            System.Collections.Generic.List<ReportField> oLoopFields = oDrawableFields != null ? oDrawableFields : oFields;
            foreach (dorrador.FrontendSystem.AspReports.ReportField oField in oLoopFields)
            {
                // The field's zero-length counter is reset before its HTML is produced for this
                // draw.
                oField.lLengthZeroCounter = 0;
                string sHTML = string.Empty;
                // A field's sOverrideFieldHTML, when set, is used instead of generated HTML.
                sHTML = string.IsNullOrEmpty(oField.sOverrideFieldHTML) ? oField.gsGetFieldHTML(rsData, oDynAggregatedValues) : oField.sOverrideFieldHTML;

                if (string.IsNullOrWhiteSpace(sHTML))
                    continue;

                // Outside design mode, non-fixed fields are skipped when their calculated height
                // is 0; fixed fields, and all fields in design mode, are skipped when their
                // designed height is 0.
                if (oField.HeightType != dorrador.FrontendSystem.AspReports.wfFieldHeightType.Fix && !this.oReport.bDesignMode)
                {
                    if (oField.cCalculatedHeight == 0)
                        continue;
                }
                else if (oField.cHeight == 0)
                    continue;

                if (oField.cWidth == 0)
                    continue;

                // In page headers, a placeholder whose user parameter is blank removes the whole
                // field HTML; otherwise the text is inserted, and OrderCarrier is formatted as a
                // number with 2 decimals.
                if (this.SectionType == wfReportSectionTypes.PageHeader)
                {
                    if (sHTML.Contains("$OrderCarrierText$"))
                        if (string.IsNullOrWhiteSpace(oReport.oUserParams.get_sProp("OrderCarrierText", "")))
                            sHTML = string.Empty;
                        else
                            sHTML = sHTML.Replace("$OrderCarrierText$", oReport.oUserParams.get_sProp("OrderCarrierText", ""));

                    if (sHTML.Contains("$OrderCarrier$"))
                        if (string.IsNullOrWhiteSpace(oReport.oUserParams.get_sProp("OrderCarrier", "")))
                            sHTML = string.Empty;
                        else
                            sHTML = sHTML.Replace("$OrderCarrier$", oReport.oUserParams["OrderCarrier", 0.0M].gsFormatNumber(2));
                }

                // A forced height is applied once and then cleared, while SetHeightInStyle applies
                // the calculated height on every draw.
                if (oField.bForceHeight || oField.SetHeightInStyle)
                {
                    oField.mReplaceHeight(ref sHTML, oField.cCalculatedHeight, true);

                    if (oField.bForceHeight)
                        oField.bForceHeight = false;
                }

                osReport.bAppend(sHTML);

                if (!oReport.bDesignMode)
                {
                    oReport.osExcel.bAppend("<td>");
                    oReport.osExcel.bAppend(sHTML);
                    oReport.osExcel.bAppend("</td>");
                }
                else
                {
                    // In design mode non-fixed fields get a marker line at their top.
                    if (oField.HeightType != dorrador.FrontendSystem.AspReports.wfFieldHeightType.Fix)
                    {
                        string sTopLineStyle = "top: " + oField.cTop.gsToCm() + ";";
                        osReport.bAppend("<div style=\"" + sTopLineStyle + "\" class=\"DynamicFieldTopLine\"></div>");
                    }
                }
            }

            osReport.bAppend("</div>");

            if (!this.oReport.bDesignMode)
                this.oReport.osExcel.bAppend("</tr>");


            return true;
        }
        /// <summary>
        /// Returns true when the section has no condition, when the condition ID is not among the
        /// report's conditions, or when the report disables show conditions; only an evaluated
        /// result is inverted.
        /// </summary>
        public bool gbCheckShowCondition(dorrador.Sys.Data.Recordset rsData, dorrador.Sys.Tools.DynamicObject oDynAggregatedValues)
        {
            bool bCheck = true;
            if (lShowConditionID > 0)
            {
                dorrador.FrontendSystem.AspReports.ReportShowCondition oRSC = null;
                oRSC = oReport.ReportShowConditions.Find(x => x.lConditionID == lShowConditionID);

                if ((oRSC != null) && !oReport.bNoShowConditions)
                {
                    bCheck = oRSC.gbCheck(null, this, rsData, oDynAggregatedValues);
                    if (this.bInvertShowCondition)
                        bCheck = !bCheck;
                }
            }
            return bCheck;
        }
        /// <summary>
        /// Sets cCalculatedSectionHeight for the current data row. It keeps the designed height in
        /// design mode or when no field has a dynamic height type. Otherwise it measures each
        /// non-fixed field's content and moves fields with dynamic positions down by the growth of
        /// the field above them. The result is the larger of the tallest measured content and the
        /// lowest visible fixed field, plus the designed blank space below the lowest field.
        /// </summary>
        internal void gCalcSectionHeightInMM(dorrador.Sys.Data.Recordset rsData, dorrador.Sys.Tools.DynamicObject oDynAggregatedValues, System.Collections.Generic.List<ReportField> oFields)
        {
            // Default Höhe zuweisen
            cCalculatedSectionHeight = this.cSectionHeightInMM;

            // Zeilen ohne dynamische Höhen brauchen keine besondere Behandlung...
            if (!bHasDynamicFieldHeights)
                return;

            // Design mode keeps the designed height so the layout can be edited at its stored
            // size.
            if (oReport.bDesignMode)
                return;

            // Nur größenveränderbare Felder betrachten, die Felder besitzen!
            List<dorrador.FrontendSystem.AspReports.ReportField> oDynFields = oFields.FindAll(x => x.HeightType != dorrador.FrontendSystem.AspReports.wfFieldHeightType.Fix).OrderBy(y => y.cTop).ToList();

            List<FieldContent> oFieldContents = new List<FieldContent>();
            foreach (var oCurField in oDynFields)
            {
                // The HTML is generated here only for measuring; bDraw generates it again when
                // drawing.
                string sHTML = oCurField.gsGetFieldHTML(rsData, oDynAggregatedValues);

                dorrador.FrontendSystem.AspReports.FieldContent oFieldContent = new dorrador.FrontendSystem.AspReports.FieldContent(oCurField, sHTML, this);
                oFieldContent.gMeasureHeightInMM();

                oFieldContents.Add(oFieldContent);

                // The flag records a "$FF$" marker in the content and feeds
                // bFieldWithForcedPageBreak.
                oCurField.bHTMLContainsFF = sHTML.Contains("$FF$");
            }
            // Behandlung von DynTop bei Feldern in Zeilen mit dynamischen Feldern
            foreach (var oDynPosField in oFields.FindAll(x => x.PositionType == dorrador.FrontendSystem.AspReports.wfFieldPositionType.Dynamic).OrderBy(y => y.cTop))
            {
                // Finds the nearest non-fixed field above this one, then among the fields at that
                // same top the one with the largest calculated height; when none exists Last
                // throws and the field keeps its position.
                var oLastDynHeightField = default(ReportField);
                try
                {
                    oLastDynHeightField = oDynFields.Last(x => x.HeightType != dorrador.FrontendSystem.AspReports.wfFieldHeightType.Fix && x.cTop < oDynPosField.cTop && !(x.lFieldID == oDynPosField.lFieldID));
                    oLastDynHeightField = oDynFields.FindAll(x => x.cTop == oLastDynHeightField.cTop && x.HeightType != dorrador.FrontendSystem.AspReports.wfFieldHeightType.Fix && !(x.lFieldID == oDynPosField.lFieldID)).OrderBy(y => y.cCalculatedHeight).Last();
                }
                catch (System.Exception)
                {
                    continue;
                }

                // Offset is the field's growth plus any shift it got itself: top 10, height 5 and
                // calculated height 12 give 7, so a field at top 20 moves to 27.
                decimal cOffset = oLastDynHeightField.cCalculatedHeight - oLastDynHeightField.cHeight;
                if (oLastDynHeightField.cCalculatedTop != 0)
                    cOffset += oLastDynHeightField.cCalculatedTop - oLastDynHeightField.cTop;

                decimal cNewTop = oDynPosField.cTop + cOffset;
                // The new top is held between the section's smallest field top and the calculated
                // top of the field above.
                decimal cMinTop = oFields[0].oSection.oFields.Min(x => x.cTop);
                if (cNewTop < cMinTop)
                    cNewTop = cMinTop;
                if (cNewTop < oLastDynHeightField.cCalculatedTop)
                    cNewTop = oLastDynHeightField.cCalculatedTop;

                // A moved field that would land exactly at 0 gets 0.0001 mm instead, since a
                // calculated top of 0 elsewhere means "use the designed top".
                if (cNewTop == 0 && cOffset != 0 && oDynPosField.cTop != 0)
                    cNewTop = new decimal(1, 0, 0, false, 4);

                oDynPosField.cCalculatedTop = cNewTop;
            }

            // cFieldTotalHeight of each measured field; 0 when there are no dynamic fields.
            decimal cMaxFieldContentHeight = (oFieldContents != null && oFieldContents.Count > 0) ? oFieldContents.Max(x => x.cFieldTotalHeight) : 0;

            // Only fixed-height fields whose own show condition passes count, and their bottom
            // uses the calculated top when one was set.
            var oVisibleFields = oFields.Where(@field => @field.HeightType == dorrador.FrontendSystem.AspReports.wfFieldHeightType.Fix && @field.gbCheckShowCondition(rsData, oDynAggregatedValues));

            decimal cMaxNonDynField = 0;
            if (oVisibleFields.Count() > 0)
                cMaxNonDynField = oVisibleFields.Max(x => x.cHeight + (x.cCalculatedTop != 0 ? x.cCalculatedTop : x.cTop));

            cCalculatedSectionHeight = (cMaxFieldContentHeight > cMaxNonDynField) ? cMaxFieldContentHeight : cMaxNonDynField;

            // Blank space below the lowest field in the design is kept: a 50 mm section whose
            // lowest field ends at 45 mm gets 5 mm added.
            decimal cWhiteSpaceToBorder = cSectionHeightInMM - (oFields[0].oSection.oFields.Max(x => x.cTop + x.cHeight));
            if (cWhiteSpaceToBorder > 0)
                this.cCalculatedSectionHeight += cWhiteSpaceToBorder;
        }
        /// <summary>
        /// Designed height minus the lowest field bottom; with no fields DefaultIfEmpty gives 0, so
        /// the whole height is returned.
        /// </summary>
        internal decimal mcGetSectionBottomWhitespace()
        {
            return (this.cSectionHeightInMM - (this.oFields.Select(x => x.cTop + x.cHeight).DefaultIfEmpty(0M).Max()));
        }

        /// <summary>
        /// Two nulls are equal, one null is not equal to a section, and two sections are equal when
        /// their lSectionID matches, even if they are different objects.
        /// </summary>
        public static bool operator ==(dorrador.FrontendSystem.AspReports.ReportSection o1, dorrador.FrontendSystem.AspReports.ReportSection o2)
        {
            if ((object)o1 == null || (object)o2 == null)
            {
                if ((object)o1 == null && (object)o2 == null)
                    return true;
                else
                    return false;
            }
            return o1.lSectionID == o2.lSectionID;
        }
        public static bool operator !=(dorrador.FrontendSystem.AspReports.ReportSection o1, dorrador.FrontendSystem.AspReports.ReportSection o2)
        {
            return !(o1 == o2);
        }
        public override int GetHashCode()
        {
            // Überflüssige Implementierung, da die equality operators überschrieben sind.
            return base.GetHashCode();
        }
        /// <summary>
        /// Delegates to the overloaded == after casting obj to ReportSection.
        /// </summary>
        public override bool Equals(object obj)
        {
            // Überflüssige Implementierung, da die equality operators überschrieben sind.
            return this == (dorrador.FrontendSystem.AspReports.ReportSection)obj;
        }
    }
}
