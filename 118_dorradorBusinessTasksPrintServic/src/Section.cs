 /*
  * Stores, reads and exchanges print-form sections: a section is a row in tdPrintFormMembers, and
  * its cells are rows in tdPrintFormsMemberContent keyed by MemberID, Row and Col. Import and the
  * two save methods walk the wfSectionRow nodes of an XmlDocument, numbering rows and columns from
  * 1 in document order, and write one content row per child node. Export and gsGetSectionXML go
  * the other way and build XML text from the table. Each cell's layout is kept in a Params string
  * of "Name:Value;" tags, which gsGetTagValue and gsSetTagValue read and rewrite, and the span
  * helpers sum "+"-joined widths and heights. Most database methods log the exception message
  * through the ClientInfo and then rethrow it.
  */
 using System;
 using System.Linq;
 using dorrador.Sys.Data;
 using dorrador.Sys.Tools;
 using dorrador.Sys.Xml;
 
 namespace dorrador.BusinessTasks.PrintServices
 {
    /// <summary>
    /// Section Class
    /// </summary>
    public class Section
    {
        #region Consts
        /// <summary>
        /// Default row and column of a section's first cell, as text.
        /// </summary>
        private const string csDefRow = "1";
        private const string csDefCol ="1";
        private const string csDefContent = "";
        private const int csDefActionID = 0;
        private const string csDefActionText = "";
        /// <summary>
        /// Align is stored as "horizontal;vertical" indexes; gsGetSectionXML turns "0;0" into
        /// center and middle.
        /// </summary>
        private const string csDefAlign = "0;0";
        /// <summary>
        /// Default Params for DesignType "0", with width 100 and height 0.5. The other tags are
        /// present with empty values, so gsSetTagValue later replaces them in place instead of
        /// appending them.
        /// </summary>
        private const string csDefParamsPrintMode = "ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;";
        /// <summary>
        /// Design types other than "0" start with empty width and height tags only.
        /// </summary>
        private const string csDefParamsElse = "ColWidth:;RowHeight:;";
        #endregion Consts

        #region SetSectionMemberType
        /// <summary>
        /// SetSectionMemberType
        /// </summary>
        /// <param name="lMemberID"></param>
        /// <param name="lNewMemberTypeID"></param>
        /// <returns></returns>
        public static bool gbSetSectionMemberType(ClientInfo oClientInfo,int lMemberID, int lNewMemberTypeID)
        {
            string sSQL;

            // The member is chosen by its numeric ID alone.
            string sWhere = " MemberID=" + lMemberID;
            sSQL = "UPDATE tdPrintFormMembers " +
                   " SET MemberTypeID=#1#" +
                   " WHERE " + sWhere;
            // The placeholder is filled by string replacement after the statement text is built.
            sSQL = sSQL.Replace("#1#", DataTypeFunctions.gsCStr(lNewMemberTypeID));

            // Returns true only when the UPDATE reports at least one affected row, so an unknown
            // MemberID gives false.
            return DataMethods2.glDBExecute(oClientInfo, sSQL) > 0;
        }
        #endregion

        #region SectionImport
        /// <summary>
        /// SectionImport
        /// </summary>
        /// <param name="sMemberID"></param>
        /// <param name="oXML"></param>
        /// <returns></returns>
        public static bool gbSectionImport(ClientInfo oClientInfo, string sMemberID, XmlDocument oXML)
        {
            // The string ID is converted with glCInt, and the work is passed to the numeric
            // overload.
            return gbSectionImport(oClientInfo, DataTypeFunctions.glCInt(sMemberID), oXML);
        }

        /// <summary>
        /// SectionImport
        /// </summary>
        /// <param name="lMemberID"></param>
        /// <param name="oXML"></param>
        /// <returns></returns>
        public static bool gbSectionImport(ClientInfo oClientInfo,int lMemberID, XmlDocument oXML)
        {
            // Replaces all content of a member with the cells in the XML. Returns false only when
            // the document has no root element. Otherwise it returns true after the inserts,
            // whatever each insert reports.
            Recordset Rst;
            string sSQL;
            int RowCount=0,ColCount=0;
            
            try
            {
                string sWhere;
                
                // A document without a root element is rejected before anything is deleted.
                XmlNode oRoot = oXML.documentElement;
                if (oRoot == null)
                    return false;
                // The member's DesignType comes from joining it to its member type; when the
                // member or its type is not found, the value is -1.
                sSQL = "SELECT DesignType " +
                       " FROM tdPrintFormsMemberTypes,tdPrintFormMembers" + 
                       " WHERE " + 
                       " tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " +
                       " AND MemberID=" + lMemberID;
                Rst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                int lDesignType;
                if (!Rst.EOF)
                    lDesignType = Rst.get_Fields("DesignType").lValue;
                else
                    lDesignType = -1;
                Rst.Close();
                // All existing cells of the member are deleted first, so the import replaces the
                // stored layout instead of merging into it.
                DataMethods2.glDBDelete(oClientInfo,"tdPrintFormsMemberContent","MemberID=" + lMemberID);
                // The "//wfSectionRow" query matches rows at any depth in the document, taken in
                // document order.
                foreach (XmlNode oSectionRow in oRoot.selectNodes("//wfSectionRow"))
                {
                    // A row without child nodes is skipped and does not use up a row number.
                    if (oSectionRow.childNodes().length == 0)
                        continue;
                    // The Section default Widths and Heights  by designtype 
                    string sSectionWidth, sSectionHeight;
                    if (lDesignType == 0)
                    {
                        sSectionWidth = 
                            DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(
                                                            100d / oSectionRow.childNodes().length));
                        sSectionHeight = "2";
                    }
                    else
                    {
                        sSectionWidth = "";
                        sSectionHeight = "";
                    }
                    // Row numbers count only the rows that are not empty. For example, XML rows
                    // with 3, 0 and 2 fields are stored as Row 1 and Row 2.
                    RowCount++;
                    ColCount = 0;
                    foreach (XmlNode oSectionField in oSectionRow.childNodes())
                    {
                        // Column numbers restart at 1 in each row and follow the order of the
                        // child nodes.
                        ColCount++;
                        sWhere = "";
                        sWhere = "MemberID=" + lMemberID + 
                                " AND Row=" + RowCount +
                                " AND Col=" + ColCount;
                        // Whether a CustomFieldParams child exists decides between the nine-column
                        // and the eight-column INSERT.
                        if (oSectionField.selectSingleNode("CustomFieldParams") != null)
                        {
                            // Params, Align and CustomFieldParams sit inside quotes in the
                            // template and only have their single quotes doubled. Content and
                            // ActionText are passed through gsStr2Sql and placed without quotes.
                            sSQL = "INSERT tdPrintFormsMemberContent " +
                                   "(MemberID,Row,Col,Content,ActionID,ActionText,Params," +
                                   " Align,CustomFieldParams) " +
                                   "VALUES (#1#,#2#,#3#,#4#,#5#,#6#,'#7#','#8#','#9#')";
                            sSQL = sSQL.Replace("#1#", DataTypeFunctions.gsCStr(lMemberID));
                            sSQL = sSQL.Replace("#2#", DataTypeFunctions.gsCStr(RowCount));
                            sSQL = sSQL.Replace("#3#", DataTypeFunctions.gsCStr(ColCount));

                            // Content is cut to its first 200 characters before it is written.
                            sSQL = sSQL.Replace("#4#", DataTools.gsStr2Sql(StringFunctions.Left(oSectionField.selectSingleNode("Content").text, 200)));
                            // ActionID text is converted with glCInt, so the statement always
                            // receives a number.
                            sSQL = sSQL.Replace("#5#", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oSectionField.selectSingleNode("ActionID").text)));
                            sSQL = sSQL.Replace("#6#", DataTools.gsStr2Sql(oSectionField.selectSingleNode("ActionText").text));
                            // Single quotes are doubled so that the value fits inside the quoted
                            // SQL literal.
                            sSQL = sSQL.Replace("#7#", StringFunctions.Replace(oSectionField.selectSingleNode("Params").text, "'", "''", true));
                            sSQL = sSQL.Replace("#8#", StringFunctions.Replace(oSectionField.selectSingleNode("Align").text, "'", "''", true));
                            sSQL = sSQL.Replace("#9#", StringFunctions.Replace(oSectionField.selectSingleNode("CustomFieldParams").text, "'", "''", true));
                        }
                        else
                        {
                            sSQL = "INSERT tdPrintFormsMemberContent " +
                                   "(MemberID,Row,Col,Content,ActionID,ActionText,Params," +
                                   " Align) " +
                                   "VALUES (#1#,#2#,#3#,#4#,#5#,#6#,'#7#','#8#')";
                            sSQL = sSQL.Replace("#1#", DataTypeFunctions.gsCStr(lMemberID));
                            sSQL = sSQL.Replace("#2#", DataTypeFunctions.gsCStr(RowCount));
                            sSQL = sSQL.Replace("#3#", DataTypeFunctions.gsCStr(ColCount));
                            // the second Paremeter will be shortened to 200 Chars to save Space in the datatable
                            sSQL = sSQL.Replace("#4#", DataTools.gsStr2Sql(StringFunctions.Left(oSectionField.selectSingleNode("Content").text, 200)));
                            sSQL = sSQL.Replace("#5#", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oSectionField.selectSingleNode("ActionID").text)));
                            sSQL = sSQL.Replace("#6#", DataTools.gsStr2Sql(oSectionField.selectSingleNode("ActionText").text));
                            sSQL = sSQL.Replace("#7#", StringFunctions.Replace(oSectionField.selectSingleNode("Params").text, "'", "''", true));
                            sSQL = sSQL.Replace("#8#", StringFunctions.Replace(oSectionField.selectSingleNode("Align").text, "'", "''", true));
                        }
                        // Each cell is written by its own statement, and the affected-row count is
                        // not checked.
                        DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                }
                // The method reaches this point after every non-empty row has been processed.
                return true;
            }
            catch (Exception ex)
            {
                // The error is logged with the method name and then rethrown to the caller.
                oClientInfo.LogSysEvent("Error in gbSectionImport:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex;
            }
        }
        #endregion Sectionimport


        #region SectionExport
        /// <summary>
        /// SectionExport
        /// </summary>
        /// <param name="lMemberID"></param>
        /// <returns></returns>
        public static string gsSectionExport(ClientInfo oClientInfo,int lMemberID)
        {
            // Builds a wfSectionPage XML string with one wfSectionRow per stored row that has
            // cells, followed by the member's description. Its element layout is the one
            // gbSectionImport reads back.
            Recordset RowRst, SectionRst,FieldRst;
            string sWhere;
            string sSQL;
            
            string psXML="";
            string psSection="";
            
            try
            {
                // GROUP BY Row returns each distinct row number of the member once.
                sWhere = "SELECT row FROM tdPrintFormsMemberContent WHERE MemberID=" +
                            DataTypeFunctions.gsCStr(lMemberID) + " Group BY Row";
                RowRst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sWhere);

                psXML = "<wfSectionPage>" + StringFunctions.vbCrLf();
                while (!RowRst.EOF)
                {
                    // The column list covers the whole member and is not filtered by row. Each row
                    // therefore tries every column number used anywhere, and positions with no
                    // cell return no record.
                    sWhere = "SELECT Col FROM tdPrintFormsMemberContent WHERE MemberID=" +
                                    DataTypeFunctions.gsCStr(lMemberID) + " Group BY Col";
                    SectionRst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sWhere);
                    psSection = "";
                    while (!SectionRst.EOF)
                    {
                        // The join adds MemberTypeID and MemberDesc from tdPrintFormMembers to
                        // each cell record.
                        sSQL = "SELECT * FROM tdPrintFormsMemberContent,tdPrintFormMembers " +
                               " WHERE " +
                               " tdPrintFormsMemberContent.MemberID=" +
                               DataTypeFunctions.gsCStr(lMemberID) +
                               " AND tdPrintFormsMemberContent.MemberID=tdPrintFormMembers.MemberID"+
                               " AND Col=" + SectionRst.get_Item("col").sValue +
                               " AND Row=" + RowRst.get_Item("row").sValue;
                        FieldRst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                        // Only the first record at a Row/Col position is exported; positions
                        // without a record add nothing.
                        if (!FieldRst.EOF)
                        {
                            psSection += "<wfSectionField>" + StringFunctions.vbCrLf();
                            // Free-text values are wrapped in CDATA, while ActionID and Align are
                            // written as plain text.
                            psSection += "<ActionID>" + FieldRst.get_Item("ActionID").sValue + "</ActionID>" +
                                            "<Content><![CDATA[" + FieldRst.get_Item("Content").sValue + "]]></Content>" +
                                            "<ActionText><![CDATA[" + FieldRst.get_Item("ActionText").sValue + "]]></ActionText>" +
                                            "<CustomFieldParams><![CDATA[" + FieldRst.get_Item("CustomFieldParams").sValue + "]]></CustomFieldParams>" +
                                            "<Params><![CDATA[" + FieldRst.get_Item("Params").sValue + "]]></Params>" +
                                            "<Align>" + FieldRst.get_Item("Align").sValue + "</Align>";
                            psSection += "<MemberType>" + FieldRst.get_Item("MemberTypeID").sValue + "</MemberType>";
                            psSection += "<MemberDesc><![CDATA[" + FieldRst.get_Item("MemberDesc").sValue + "]]></MemberDesc>";
                            psSection += "</wfSectionField" + ">" + StringFunctions.vbCrLf();
                        }
                        SectionRst.MoveNext();
                    }
                    // A row is written only when at least one of its columns produced a field.
                    if (psSection.bIsNotNullOrEmpty())
                    {
                        psXML += "<wfSectionRow>";
                        psXML += psSection;
                        psXML += "</wfSectionRow>" + StringFunctions.vbCrLf();
                        psSection = "";
                    }
                    RowRst.MoveNext();
                    // The column recordset is reopened for every row, so it is closed here on each
                    // pass.
                    SectionRst.Close();
                }
                // The member description is read again by MemberID and written once, after all
                // rows.
                psXML += "<MemberDesc><![CDATA[" +
                            DataMethods.gsGetDBValue(oClientInfo,
                                            "MemberDesc",
                                            "tdPrintFormMembers",
                                            "MemberID=" +
                                            DataTypeFunctions.glCInt(
                                                lMemberID), "", PublicEnums.wfEnumDataSources.wfDataSourceData) +
                            "]]></MemberDesc>" + StringFunctions.vbCrLf();
                psXML += "</wfSectionPage>" + StringFunctions.vbCrLf();
                RowRst.Close();
                return psXML;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("Error in gsSectionExport:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex;
            }
        }
        #endregion SectionExport

        #region CreateNewsection
        /// <summary>
        /// Create New Section,,, in 2 Steps: 1. Create the empty Section, 2. Create the Section-Content
        /// </summary>
        /// <param name="sMemberName"></param>
        /// <param name="sMemberTypeID"></param>
        /// <returns></returns>
        public static int glCreateNewSection(ClientInfo oClientInfo,string sMemberName, string sMemberTypeID)
        {
            // The member type ID given as text is converted with glCInt before the numeric
            // overload runs.
            return glCreateNewSection(oClientInfo,sMemberName, DataTypeFunctions.glCInt(sMemberTypeID));
        }

        /// <summary>
        /// Create New Section,,, in 2 Steps: 1. Create the empty Section, 2. Create the Section-Content
        /// </summary>
        /// <param name="sMemberName"></param>
        /// <param name="lMemberTypeID"></param>
        /// <returns></returns>
        public static int glCreateNewSection(ClientInfo oClientInfo,string sMemberName, int lMemberTypeID)
        {
            string sSQL;
            int NewSectionID;
            string sDesignType;
            int lReturn = 0;

            try
            {
                // DesignType is read as a number, with 0 when the type is not found, and kept as
                // text for gbCheckSectionContent.
                sDesignType = DataTypeFunctions.gsCStr(DataMethods.glGetDBValue(oClientInfo, "DesignType", "tdPrintFormsMemberTypes",
                                                     "MemberTypeID=" + lMemberTypeID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                // The new ID is taken before the INSERT and reused for the member row and its
                // default content.
                NewSectionID = Section.glGetNextSectionID(oClientInfo);
                
                //New section.
                // we try with Booking Date, if this field exists
                try
                {
                    // The first attempt also writes CreationDate, taken from the client's booking
                    // date, and UserInitials from the current user. If this statement throws, the
                    // catch below retries without those columns.
                    sSQL = "INSERT tdPrintFormMembers (MemberID,MemberDesc,MemberTypeID,CreationDate, UserInitials) VALUES ($1$,'$2$',$3$,$4$,$5$)";
                    sSQL = sSQL.Replace("$1$", DataTypeFunctions.gsCStr(NewSectionID));
                    // Single quotes are doubled first, and the result is then cut to 100
                    // characters.
                    sSQL = sSQL.Replace("$2$", StringFunctions.Left(sMemberName.Replace("'","''"), 100));
                    sSQL = sSQL.Replace("$3$", DataTypeFunctions.gsCStr(lMemberTypeID));
                    sSQL = sSQL.Replace("$4$", DataTools.gsDateTime2Sql(oClientInfo.oClientProperties.dtBookingDate));
                    sSQL = sSQL.Replace("$5$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
                    // The new ID is kept only when the INSERT reports an affected row.
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData) > 0)
                        lReturn = NewSectionID;
                    else
                        lReturn = 0;
                }
                catch (Exception)
                {
                    // we try without booking Date
                    sSQL = "INSERT tdPrintFormMembers (MemberID,MemberDesc,MemberTypeID) VALUES ($1$,'$2$',$3$)";
                    // Fallback INSERT with only ID, description and member type, built the same
                    // way as the first attempt.
                    sSQL = sSQL.Replace("$1$", DataTypeFunctions.gsCStr(NewSectionID));
                    sSQL = sSQL.Replace("$2$", StringFunctions.Left(sMemberName.Replace("'", "''"), 100));
                    sSQL = sSQL.Replace("$3$", DataTypeFunctions.gsCStr(lMemberTypeID));
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData) > 0)
                        lReturn = NewSectionID;
                    else
                        lReturn = 0;

                }
                
                // gbCheckSectionContent adds the default first cell only when the member has no
                // content. A second call finds that cell and returns true. Because it returns true
                // or throws, the method returns NewSectionID whenever no exception escapes.
                gbCheckSectionContent(oClientInfo, DataTypeFunctions.gsCStr(NewSectionID), sDesignType);
                // the new Section, create default section content
                if (gbCheckSectionContent(oClientInfo, DataTypeFunctions.gsCStr(NewSectionID), sDesignType))
                    lReturn = NewSectionID;
                else
                    lReturn = 0;
            }
            catch (Exception ex)
            {
                // On failure the message is logged and the exception rethrown, so callers never
                // receive the 0 from this path.
                oClientInfo.LogSysEvent("Error in gnCreateNewMember:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex; ;
            }
            return lReturn;
        }
        #endregion createnewsection

        #region getNextSectionID
        /// <summary>
        /// getNextSectionID
        /// </summary>
        /// <param name="lDesignType">DesignType: 0 = PrintMode, 1 = Else</param>
        /// <returns></returns>
        public static int glGetNextSectionID(ClientInfo oClientInfo, int lDesignType = 0)
        {
            try
            {
                // The next free ID comes from RecordID for the tdPrintFormMembers table.
                return RecordID.glGetNextRecordID(oClientInfo, "tdPrintFormMembers");
            }
            catch (Exception ex)
            {
                // The error is logged and the exception rethrown, so create and copy stop before
                // they insert anything.
                oClientInfo.LogSysEvent("Error in glGetNextMemberID:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex;
            }
        }
        #endregion getNextSectionID

        #region gbCheckSectionContent
        /// <summary>
        /// gbCheckSectionContent, check if there is existing content,
        /// if there is no content, initialise with a empty line/column
        /// </summary>
        /// <param name="sMemberID"></param>
        /// <param name="sDesignType"></param>
        /// <returns></returns>
        public static bool gbCheckSectionContent(ClientInfo oClientInfo, string sMemberID, string sDesignType)
        {
            string sSQL;
            try
            {
                // Counts every content row of the member; only a count of 0 triggers the insert
                // below.
                if (DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", "MemberID=" + DataTypeFunctions.glCInt(sMemberID),
                                             "*", PublicEnums.wfEnumDataSources.wfDataSourceData)==0)
                {
                    // Inserts one cell at Row 1, Col 1 with the default action, empty content,
                    // Align "0;0" and the Params default for the design type.
                    sSQL = "INSERT tdPrintFormsMemberContent " +
                            "(MemberID,Row,Col,ActionID,ActionText,Content,Align,Params) " +
                    "VALUES  ( " + DataTypeFunctions.glCInt(sMemberID) + " , " +
                    "1 , " +
                    "1 , " +
                    csDefActionID + " , " +
                    csDefActionText.gs2Sql() + " , " +
                    csDefContent.gs2Sql() + " , " +
                    csDefAlign.gs2Sql() + " , " +
                    (sDesignType == "0" ? csDefParamsPrintMode : csDefParamsElse).gs2Sql() +
                    "  )";
                    // The insert's affected-row count is not checked; the method returns true once
                    // the statement has run.
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                    return true;
                }
                else
                {
                    // Existing content is left as it is; this case counts as success too.
                    return true;
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("Error in gbCheckSectionContent:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex;
            }
        }
        #endregion gbCheckSectionContent

        #region gbSectionSave

        /// <summary>
        /// gbSectionSave
        /// </summary>
        /// <param name="sFormID"></param>
        /// <param name="sMemberID"></param>
        /// <param name="oXML"></param>
        /// <returns></returns>
        public static bool gbSectionSave(ClientInfo oClientInfo, string sFormID, string sMemberID, XmlDocument oXML)
        {
            // Merges the XML into the stored cells: each Row/Col position in the XML is inserted
            // when absent and updated when present. Stored cells beyond the XML's rows or columns
            // are left unchanged. The result is the outcome of the last statement, or false when
            // no statement ran or the root is missing.
            Recordset Rst;
            string sSQL;
            int RowCount = 0, ColCount = 0;
            string sWhere;
            XmlNode oRoot;
            string sSectionWidth, sSectionHeight,sParDefault;
            string  sColWidth, sRowHeight;
            int lDesignType;
            bool bOk = false;
            RowCount = 0;
            ColCount = 0;

            try
            {


                oRoot = oXML.documentElement;
                if (oRoot == null)
                    return false;
                // Reads the DesignType through the member's type, or -1 when none is found, as in
                // gbSectionImport.
                sSQL = "SELECT DesignType " +
                       " FROM tdPrintFormsMemberTypes,tdPrintFormMembers" +
                       " WHERE " +
                       " tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " +
                       " AND MemberID=" + DataTypeFunctions.glCInt(sMemberID); ;
                Rst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                if (!Rst.EOF)
                    lDesignType = Rst.get_Fields("DesignType").lValue;
                else
                    lDesignType = -1;
                Rst.Close();
                foreach (XmlNode oSectionRow in oRoot.selectNodes("//wfSectionRow"))
                {
                    // A row without child nodes is skipped and does not advance RowCount.
                    if (oSectionRow.childNodes().length == 0)  continue;
                    // The Section default Widths and Heights  by designtype 
                    
                    if (lDesignType == 0)
                    {
                        // For DesignType 0, the default width is 100 divided by the number of
                        // fields in the row, converted with glCInt. For example, 4 fields give 25.
                        // The default height is "2".
                        sSectionWidth =
                            DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(
                                                            100d / oSectionRow.childNodes().length));
                        sSectionHeight = "2";
                    }
                    else
                    {
                        // For other design types the defaults are empty, so a cell without a span
                        // value gets "ColWidth:" or "RowHeight:" with nothing after it.
                        sSectionWidth = "";
                        sSectionHeight = "";
                    }

                    RowCount++;
                    ColCount = 0;
                    foreach (XmlNode oSectionField in oSectionRow.childNodes())
                    {
                        ColCount++;
                        sWhere = "";
                        // The where clause picks exactly one Row/Col position of the member. It is
                        // used for the existence check, the UPDATE and the Params read.
                        sWhere = "MemberID=" + DataTypeFunctions.glCInt(sMemberID) +
                                " AND Row=" + RowCount +
                                " AND Col=" + ColCount;

                        // The position's existence decides between INSERT and UPDATE, so each
                        // position is checked on its own.
                        if (DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", sWhere,
                                                  "*", PublicEnums.wfEnumDataSources.wfDataSourceData) == 0)
                        {
                            // A new cell gets Content, ActionID, ActionText, freshly built Params
                            // and CustomFieldParams; Align is not set by this INSERT.
                            sSQL = "INSERT tdPrintFormsMemberContent " +
                                   "(MemberID,Row,Col,Content,ActionID,ActionText,Params,CustomFieldParams) " +
                                   "VALUES (#1#,#2#,#3#,#4#,#5#,#6#,#7#,'#8#')";
                            sSQL = sSQL.Replace("#1#", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sMemberID)));
                            sSQL = sSQL.Replace("#2#", DataTypeFunctions.gsCStr(RowCount));
                            sSQL = sSQL.Replace("#3#", DataTypeFunctions.gsCStr(ColCount));
                            // the second Paremeter will be shortened to 200 Chars to save Space in the datatable
                            sSQL = sSQL.Replace("#4#", DataTools.gsStr2Sql(StringFunctions.Left(oSectionField.selectSingleNode("Content").text, 200)));
                            sSQL = sSQL.Replace("#5#", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oSectionField.selectSingleNode("ActionID").text)));
                            sSQL = sSQL.Replace("#6#", DataTools.gsStr2Sql(oSectionField.selectSingleNode("ActionText").text));
                            // gsGetColspanWidth works out the cell's width from the whole XML by
                            // design type, row and column. An empty result falls back to the row
                            // default.
                            sColWidth = DataTypeFunctions.gsCStr(ToolFunctions.gsGetColspanWidth(oXML, DataTypeFunctions.gsCStr(lDesignType), RowCount, ColCount));
                            sColWidth = (sColWidth.bIsNullOrEmpty() ? "ColWidth:" + sSectionWidth :
                                        "ColWidth:" + sColWidth);
                            sRowHeight = DataTypeFunctions.gsCStr(ToolFunctions.gsGetRowspanHeight(oXML, DataTypeFunctions.gsCStr(lDesignType), RowCount, ColCount));
                            sRowHeight = (sRowHeight.bIsNullOrEmpty() ? "RowHeight:" + sSectionHeight :
                                        "RowHeight:" + sRowHeight);
                            // The new Params hold only the two size tags. For example, with 4
                            // fields and no span values it becomes "ColWidth:25;RowHeight:2;".
                            sParDefault = sColWidth + ";" + sRowHeight + ";";
                            // Commas become dots, so a decimal comma such as "33,5" is stored as
                            // "33.5".
                            sParDefault = sParDefault.Replace(",", ".");
                            sSQL = sSQL.Replace("#7#",DataTools.gsStr2Sql(sParDefault));
                            // When reading the CustomFieldParams node fails, for example because
                            // it is absent, the placeholder is left empty inside its quotes.
                            try
                            {
                                sSQL = sSQL.Replace("#8#", StringFunctions.Replace(oSectionField.selectSingleNode("CustomFieldParams").text, "'", "''", true));
                            }
                            catch
                            {
                                sSQL = sSQL.Replace("#8#", "");
                            }
                            
                            // bOk holds the result of the latest statement.
                            bOk = (DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData)>0);
                            if (!bOk)
                            {
                                // A failed INSERT ends only the loop over this row's columns;
                                // processing continues with the next row.
                                break;
                            }
                        }
                        else
                        {
                            // Content and ActionText come from gsStr2Sql and sit without quotes in
                            // the template, like Params and CustomFieldParams.
                            sSQL = "UPDATE tdPrintFormsMemberContent SET Content=#4#,  " +
                                     "ActionID= #5#,  " +
                                     "ActionText= #6#,  " +
                                     "Params= #7#,  " +
                                     "CustomFieldParams= #8#  " +
                                     "WHERE " + sWhere;
                            // Content is cut to 200 characters here as well, as in the INSERT
                            // path.
                            sSQL = sSQL.Replace("#4#", DataTools.gsStr2Sql(StringFunctions.Left(oSectionField.selectSingleNode("Content").text, 200)));
                            sSQL = sSQL.Replace("#5#", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oSectionField.selectSingleNode("ActionID").text)));
                            sSQL = sSQL.Replace("#6#", DataTools.gsStr2Sql(oSectionField.selectSingleNode("ActionText").text));
                            Debug.Print(oSectionField.selectSingleNode("ActionText").text);
                            // The stored Params are read first, so tags not handled below are
                            // kept.
                            sParDefault = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintFormsMemberContent",
                                                                     sWhere, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            sColWidth = DataTypeFunctions.gsCStr(ToolFunctions.gsGetColspanWidth(oXML, DataTypeFunctions.gsCStr(lDesignType), RowCount, ColCount));
                            // Only the bare value is used here, because gsSetTagValue writes the
                            // "ColWidth:" name itself.
                            sColWidth = (sColWidth.bIsNullOrEmpty() ? sSectionWidth : sColWidth);
                            sColWidth = sColWidth.Replace(",", "." );

                            sRowHeight = DataTypeFunctions.gsCStr(ToolFunctions.gsGetRowspanHeight(oXML, DataTypeFunctions.gsCStr(lDesignType), RowCount, ColCount));
                            sRowHeight = (sRowHeight.bIsNullOrEmpty() ? sSectionHeight : sRowHeight);
                            sRowHeight = sRowHeight.Replace(",", ".");

                            // gsSetTagValue replaces each size value where it stands in the
                            // string, or appends the tag when it is missing.
                            sParDefault = gsSetTagValue(sParDefault, "ColWidth", ref sColWidth);
                            sParDefault = gsSetTagValue(sParDefault, "RowHeight", ref sRowHeight);

                            //keep other control Attributes
                            string sParNew;
                            
                            // Params sent in the XML are the source for the display tags copied
                            // below.
                            sParNew = oSectionField.selectSingleNode("Params").text;
                            
                            // Each listed tag is copied from the XML into the stored Params.
                            // gsGetTagValue returns "" for a tag the XML lacks, so such a tag is
                            // written with an empty value.
                            sParDefault = msSetTagValue(sParDefault, "FontHeight", gsGetTagValue(sParNew, "FontHeight"));
                            sParDefault = msSetTagValue(sParDefault, "PosTypeToShow", gsGetTagValue(sParNew, "PosTypeToShow"));
                            sParDefault = msSetTagValue(sParDefault, "ShowDate", gsGetTagValue(sParNew, "ShowDate"));
                            sParDefault = msSetTagValue(sParDefault, "DateON", gsGetTagValue(sParNew, "DateON"));
                            sParDefault = msSetTagValue(sParDefault, "BGColor", gsGetTagValue(sParNew, "BGColor"));
                            sParDefault = msSetTagValue(sParDefault, "ColSpan", gsGetTagValue(sParNew, "ColSpan"));
                            sParDefault = msSetTagValue(sParDefault, "RowSpan", gsGetTagValue(sParNew, "RowSpan"));
                            sParDefault = msSetTagValue(sParDefault, "Nobreak", gsGetTagValue(sParNew, "Nobreak"));
                            sParDefault = msSetTagValue(sParDefault, "Border", gsGetTagValue(sParNew, "Border"));
                            sParDefault = msSetTagValue(sParDefault, "CellPadding", gsGetTagValue(sParNew, "CellPadding"));
                            sParDefault = msSetTagValue(sParDefault, "BorderColor", gsGetTagValue(sParNew, "BorderColor"));
                            sParDefault = msSetTagValue(sParDefault, "GroupTypeToShow", gsGetTagValue(sParNew, "GroupTypeToShow"));
                            sParDefault = msSetTagValue(sParDefault, "NoSQLExecute", gsGetTagValue(sParNew, "NoSQLExecute"));



                            // The merged Params replace the stored value as one string.
                            sSQL = sSQL.Replace("#7#", DataTools.gsStr2Sql(sParDefault));
                            try
                            {
                                sSQL = sSQL.Replace("#8#", DataTools.gsStr2Sql(oSectionField.selectSingleNode("CustomFieldParams").text));
                            }
                            catch
                            {
                                // When the CustomFieldParams node cannot be read, the column is
                                // set to an empty string literal.
                                sSQL = sSQL.Replace("#8#", "''");
                            }
                            // Each UPDATE result overwrites bOk, so only the last statement
                            // decides what is returned.
                            bOk = (DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData) > 0);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("Error in gbSectionSave:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex;
            }
            return bOk;
        }
        #endregion

        #region gsGetSpanSumString
        /// <summary>
        /// Turns a size expression with "+" into one summed value with a unit. For example,
        /// "10px+5px" becomes "15px", with Val reading the leading number of each part. A string
        /// without "+" is returned with its commas changed to dots.
        /// </summary>
        public static string gsGetSpanSumString(string sSpanString)
        {
            double dDummy=0;
            string sUnit;
            // Commas are changed to dots before any parsing, so "1,5+1" is read as 1.5 plus 1.
            sSpanString = sSpanString.Replace(",", ".");
            if (StringFunctions.InStr(1, sSpanString, "+", true)>0)
            {
                // The expression is split into its "+" parts, and each part is added to dDummy.
                string[] aOJ = StringFunctions.Split(sSpanString, "+");

            
                for(int lCounter=0; lCounter<= BasicFunctions.UBound(aOJ); lCounter++)
                {
                    
                    // The "%" test looks at the whole expression, not just the current part. When
                    // any part has a percent sign, parts containing "PX" in any case are left out
                    // of the sum. For example, "50%+10px+20%" sums to 70.
                    if (StringFunctions.InStr(1, sSpanString, "%", true)>0)
                    {
                        if (StringFunctions.InStr(1, StringFunctions.UCase(aOJ[lCounter]), "PX", true) == 0)
                            dDummy = dDummy + DataTypeFunctions.Val(aOJ[lCounter]);
                    }
                    else
                        dDummy = dDummy + DataTypeFunctions.Val(aOJ[lCounter]);
                }
                // A percent expression always gets the unit "%".
                if (StringFunctions.InStr(1, sSpanString, "%", true)>0)
                    sUnit = "%";
                else
                {
                    string MyString;
                    int MyLen;

                    // Otherwise the unit is taken from the first part by removing its leading
                    // digits and dots. Each removal deletes every copy of that character. For
                    // example, "12.5cm" loses "1", then "2", then ".", then "5", leaving "cm".
                    MyString = aOJ[0];
                    MyLen = StringFunctions.Len(aOJ[0]);
                    // The loop runs once per character of the original part, which is enough
                    // passes because each pass removes at least one character while the front is
                    // still numeric.
                    for (int Position = 1; Position <= MyLen; Position++)
                    {
                        if (DataTypeFunctions.IsNumeric(StringFunctions.Mid(MyString, 1, 1)) == true || StringFunctions.Mid(MyString, 1, 1) == ".")
                            MyString = StringFunctions.Replace(MyString, StringFunctions.Mid(MyString, 1, 1), "", true);
                    }
                    sUnit = MyString;
                }
                // The sum is turned into text with gsCStr, and the unit is appended.
                return DataTypeFunctions.gsCStr(dDummy) + sUnit;
            }
            else
                return sSpanString;
        }
        #endregion

        #region gdGetSpanSumValue
        /// <summary>
        /// Adds up the parts of a "+" expression the same way gsGetSpanSumString does, but returns
        /// only the number as a decimal. A value without "+" returns 0.
        /// </summary>
        public static decimal gdGetSpanSumValue(string sSpanString)
        {
            double dDummy=0;
            
            
            // Commas are normalised to dots before parsing, as in gsGetSpanSumString.
            sSpanString = sSpanString.Replace(",", ".");
            if (StringFunctions.InStr(1, sSpanString, "+", true)>0)
            {
                string[] aOJ = StringFunctions.Split(sSpanString, "+");

            
                for(int lCounter=0; lCounter<= BasicFunctions.UBound(aOJ); lCounter++)
                {
                    
                    // As in gsGetSpanSumString, a "%" anywhere in the expression leaves pixel
                    // parts out of the sum.
                    if (StringFunctions.InStr(1, sSpanString, "%", true)>0)
                    { 
                        if (StringFunctions.InStr(1, StringFunctions.UCase(aOJ[lCounter]), "PX", true)==0)
                            dDummy = dDummy + DataTypeFunctions.Val(aOJ[lCounter]);
                    }
                    else
                        dDummy = dDummy + DataTypeFunctions.Val(aOJ[lCounter]);
                }
            }

            // The double total is converted to decimal with gcCCur.
            return DataTypeFunctions.gcCCur(dDummy);
        }

        #endregion

        #region gsGetSectionXML
        public static string gsGetSectionXML(ClientInfo oClientInfo, string sFormID, string sMemberID)
        {
            // Form and member IDs given as text are converted with glCInt before the numeric
            // overload runs.
            return gsGetSectionXML(oClientInfo, DataTypeFunctions.glCInt(sFormID), DataTypeFunctions.glCInt(sMemberID));
        }
        public static string gsGetSectionXML(ClientInfo oClientInfo, int lFormID, int lMemberID)
        {
            // Builds a Member XML string from the stored cells, with one wfSectionRow per stored
            // row number. Each field has its decoded Align and VAlign and its Params tags as
            // separate elements.
            Recordset Rst;
            string sSQL;
            int RowCount, ColCount;
            int lLastRow;
            XmlDocument oClientOptionsDoc = new XmlDocument();
            string sXML;
            // The first wfSectionRow is opened before the loop and is assumed to be row 1. If the
            // first stored row has another number, an empty wfSectionRow comes first.
            lLastRow = 1;

            try
            {
                sXML = "";
                RowCount = 0;
                ColCount = 0;
                sXML += "<Member>" + StringFunctions.vbCrLf();
                sXML += StringFunctions.vbCrLf() + "<MemberID>" + DataTypeFunctions.gsCStr(lMemberID) + "</MemberID>" + StringFunctions.vbCrLf();

                sXML += "<wfSectionRow>" + StringFunctions.vbCrLf();
                // NewActionText turns a NULL ActionText into an empty string. ORDER BY ROW,COL
                // keeps the cells of each row together, which the row-change test below relies on.
                sSQL = "SELECT * , " +
                        " 'NewActionText' =CASE WHEN ActionText is Null THEN '' ELSE ActionText END " +
                       " FROM tdPrintFormsMemberContent WHERE MemberID=" + lMemberID + " ORDER BY ROW,COL";
                Rst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                while (!Rst.EOF)
                {
                    // A change in the Row value closes the current wfSectionRow and opens the next
                    // one.
                    if (lLastRow != Rst.get_Fields("Row").lValue)
                    {
                        sXML += "</wfSectionRow>" + StringFunctions.vbCrLf();
                        sXML += "<wfSectionRow>" + StringFunctions.vbCrLf();
                        lLastRow = Rst.get_Fields("Row").lValue;
                    }
                    sXML += "<wfSectionField>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<MemberID>" + DataTypeFunctions.gsCStr(lMemberID) + "</MemberID>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<Row>" + DataTypeFunctions.gsCStr(Rst.get_Fields("Row").lValue) + "</Row>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<Col>" + DataTypeFunctions.gsCStr(Rst.get_Fields("Col").lValue) + "</Col>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<Content><![CDATA[" + DataTypeFunctions.gsCStr(Rst.get_Fields("Content").Value) + "]]></Content>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<ActionID>" + DataTypeFunctions.gsCStr(Rst.get_Fields("Actionid").lValue) + "</ActionID>" + StringFunctions.vbCrLf();
                    // A NULL or empty Align gives empty Align and VAlign elements.
                    if (DataTypeFunctions.IsDBNull(Rst.get_Fields("Align").Value) || Rst.get_Fields("Align").sValue.bIsNullOrEmpty())
                    {
                        sXML += StringFunctions.vbCrLf() + "<Align>" + "</Align>" + StringFunctions.vbCrLf();
                        sXML += StringFunctions.vbCrLf() + "<VAlign>" + "</VAlign>" + StringFunctions.vbCrLf();
                    }
                    else
                    {
                        // The first index of Align maps 0 to center, 1 to left and 2 to right, and
                        // any other number to empty. The second index maps 0 to middle, 1 to top
                        // and 2 to bottom. For example, "1;2" gives left and bottom.
                        sXML += StringFunctions.vbCrLf() + "<Align>" + 
                            (DataTypeFunctions.glCInt(StringFunctions.Split(Rst.get_Fields("Align").sValue, ";")[0]) == 0 ? "center" :
                             (DataTypeFunctions.glCInt(StringFunctions.Split(Rst.get_Fields("Align").sValue, ";")[0]) == 1 ? "left" :
                             (DataTypeFunctions.glCInt(StringFunctions.Split(Rst.get_Fields("Align").sValue, ";")[0]) == 2 ? "right" : ""))) +
                             "</Align>" + StringFunctions.vbCrLf();
                        sXML += StringFunctions.vbCrLf() + "<VAlign>" +
                            (DataTypeFunctions.glCInt(StringFunctions.Split(Rst.get_Fields("Align").sValue, ";")[1]) == 0 ? "middle" :
                             (DataTypeFunctions.glCInt(StringFunctions.Split(Rst.get_Fields("Align").sValue, ";")[1]) == 1 ? "top" :
                             (DataTypeFunctions.glCInt(StringFunctions.Split(Rst.get_Fields("Align").sValue, ";")[1]) == 2 ? "bottom" : ""))) +
                             "</VAlign>" + StringFunctions.vbCrLf();
                    }
                    sXML += StringFunctions.vbCrLf() + "<ActionText><![CDATA[" + Rst.get_Fields("NewActionText").sValue + "]]></ActionText>" + StringFunctions.vbCrLf();
                    // split the params tags
                    sXML += StringFunctions.vbCrLf() + "<Colspan>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "ColSpan") + "</Colspan>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<Rowspan>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "RowSpan") + "</Rowspan>" + StringFunctions.vbCrLf();
                    // Height holds the summed RowHeight, and HeightSpan the raw tag. For example,
                    // "1+0.5" gives Height "1.5" and HeightSpan "1+0.5". Width and WidthSpan do
                    // the same for ColWidth.
                    sXML += StringFunctions.vbCrLf() + "<Height>" + gsGetSpanSumString(gsGetTagValue(Rst.get_Fields("Params").sValue, "RowHeight")) + "</Height>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<HeightSpan>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "RowHeight") + "</HeightSpan>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<Width>" + gsGetSpanSumString(gsGetTagValue(Rst.get_Fields("Params").sValue, "ColWidth")) + "</Width>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<WidthSpan>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "ColWidth") + "</WidthSpan>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<BGColor>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "BGColor") + "</BGColor>" + StringFunctions.vbCrLf();
                    // The FontHeight tag is written out under the name FontSize.
                    sXML += StringFunctions.vbCrLf() + "<FontSize>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "FontHeight") + "</FontSize>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<Nobreak>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "Nobreak") + "</Nobreak>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<CellPadding>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "CellPadding") + "</CellPadding>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<Border>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "Border") + "</Border>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<BorderColor>" + gsGetTagValue(Rst.get_Fields("Params").sValue, "BorderColor") + "</BorderColor>" + StringFunctions.vbCrLf();
                    sXML += StringFunctions.vbCrLf() + "<CustomFieldParams><![CDATA[" + Rst.get_Fields("CustomFieldParams").sValue + "]]></CustomFieldParams>" + StringFunctions.vbCrLf();
                    sXML += "</wfSectionField>" + StringFunctions.vbCrLf();
                    Rst.MoveNext();
                }
                Rst.Close();
                // The last open row is closed here, so a member with no cells still yields one
                // empty wfSectionRow.
                sXML += "</wfSectionRow>" + StringFunctions.vbCrLf();
                sXML += "</Member>" + StringFunctions.vbCrLf();
                return sXML;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("Error in gsGetSectionXML:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex;
            }

        }

        #endregion

        #region gsGetTagValue
        /// <summary>
        /// from param string like "FontHeight:13;PT_FOR_NEW_INVOICE:0;PT_FOR_REPRINT:1;PT_FOR_DUPLICATE:0;PT_FOR_COPIES:0;ShowDate:;DateON:" return FontHeight
        /// </summary>
        /// <param name="sTagString"></param>
        /// <param name="sValueName"></param>
        /// <returns></returns>
        public static string gsGetTagValue(string sTagString,string sValueName)
        {
            // An empty tag string yields "" without any searching.
            if (sTagString.bIsNullOrEmpty())
                return "";

            int lStartPosValueName;
            int lStartPosValue;
            int lPosSemi;
            int lValueLength;

            // The first occurrence of the name anywhere in the string is used.
            lStartPosValueName = StringFunctions.InStr(1, sTagString, sValueName, false);

            if (lStartPosValueName==0)
                return "";

            // The value starts just after the name and its colon. For example,
            // "FontHeight:13;ShowDate:;" with FontHeight starts at position 12, finds the
            // semicolon at 14 and returns "13".
            lStartPosValue = lStartPosValueName + StringFunctions.Len(sValueName) + 1;
            lPosSemi = StringFunctions.InStr(lStartPosValueName, sTagString, ";", false);
            // When no semicolon follows, lPosSemi is 0 and the length would be negative. Math.Abs
            // turns it into a count that reaches the end of the string. For example, "A:5" with
            // name "A" returns "5".
            lValueLength = lPosSemi - lStartPosValue;
            return StringFunctions.Mid(sTagString,lStartPosValue, Math.Abs(lValueLength));
        }
        #endregion

        #region msSetTagValue,,, private, ByRef not allowed
        /// <summary>
        /// Passes a computed value to gsSetTagValue, whose ref parameter needs a variable.
        /// </summary>
        private static string msSetTagValue(string sTagString, string sValueName, string sValue)
        {
            return gsSetTagValue(sTagString, sValueName, ref sValue);
        }
        #endregion

        #region gbSetTagValue
        public static string gsSetTagValue(string sTagString, string sValueName, ref string sValue)
        {
            int lStartPosValueName;
            int lStartPosValue;
            int lPosSemi;
            
            // The tag is found by its first occurrence as a substring, starting at position 1.
            lStartPosValueName = StringFunctions.InStr(1, sTagString, sValueName, false);

            // A missing tag is appended as "Name:Value;", so the existing string should already
            // end with a semicolon.
            if (lStartPosValueName==0)
                 sTagString = sTagString + sValueName + ":" + sValue + ";";
            else
            { 
            // A present tag keeps everything up to its colon, takes the new value, and resumes at
            // the next semicolon. For example, "ColWidth:;RowHeight:;" with ColWidth 25 becomes
            // "ColWidth:25;RowHeight:;".
            lStartPosValue = lStartPosValueName + StringFunctions.Len(sValueName) + 1;
            lPosSemi = StringFunctions.InStr(lStartPosValueName, sTagString, ";", false);

            sTagString = StringFunctions.Left(sTagString, lStartPosValue -1)
                            + sValue 
                            + StringFunctions.Mid(sTagString, lPosSemi);
            }
            return sTagString;
        }
        #endregion gbSetTagValue


        #region gnCopySection
        /// <summary>
        /// glCopySection
        /// </summary>
        /// <param name="lMemberID"></param>
        /// <param name="sNewMemberName"></param>
        /// <returns></returns>
        public static int glCopySection(ClientInfo oClientInfo, int lMemberID, string sNewMemberName)
        {
            // Creates a new member with the source member's type and a new name, then copies every
            // content row of the source to the new ID with the same Row and Col. Returns the new
            // ID.
            Recordset Rst;
            string sSQL;
            int NewSectionID;
            int MemberTypeID;
            int lReturn=0;
            try
            {
                // The new ID is reserved first and is used for both the member row and all copied
                // cells.
                NewSectionID = Section.glGetNextSectionID(oClientInfo);

                // The member type is copied from the source, with 0 when the source member is not
                // found.
                MemberTypeID = DataMethods.glGetDBValue(oClientInfo, "MemberTypeID", "tdPrintFormMembers",
                                        "MemberID=" + lMemberID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                // copy Section
                try
                {
                    // As in glCreateNewSection, CreationDate and UserInitials are tried first, and
                    // the catch retries without them. Here the name is not cut to a length.
                    sSQL = "INSERT tdPrintFormMembers (MemberID,MemberDesc,MemberTypeID,CreationDate,UserInitials) VALUES ($1$,'$2$',$3$,$4$,$5$)";
                    sSQL = sSQL.Replace("$1$", DataTypeFunctions.gsCStr(NewSectionID));
                    sSQL = sSQL.Replace("$2$", StringFunctions.Replace(sNewMemberName, "'", "''", true));
                    sSQL = sSQL.Replace("$3$", DataTypeFunctions.gsCStr(MemberTypeID));
                    sSQL = sSQL.Replace("$4$", DataTools.gsDateTime2Sql(oClientInfo.oClientProperties.dtBookingDate));
                    sSQL = sSQL.Replace("$5$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
                    DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // The new ID is returned once the INSERT runs without an exception, whatever
                    // row count it reports.
                    lReturn = NewSectionID;
                }
                catch (Exception)
                {
                    sSQL = "INSERT tdPrintFormMembers (MemberID,MemberDesc,MemberTypeID) VALUES ($1$,'$2$',$3$)";
                    sSQL = sSQL.Replace("$1$", DataTypeFunctions.gsCStr(NewSectionID));
                    sSQL = sSQL.Replace("$2$", StringFunctions.Replace(sNewMemberName, "'", "''", true));
                    sSQL = sSQL.Replace("$3$", DataTypeFunctions.gsCStr(MemberTypeID));
                    DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    lReturn = NewSectionID;
                }
                
                // copy section Content
                sSQL = "SELECT * , " +
                       " 'NewActionText' =CASE WHEN ActionText is Null THEN '' ELSE ActionText END " +
                       " FROM tdPrintFormsMemberContent WHERE MemberID=" + lMemberID;
                // Every content row of the source member is read, with NULL ActionText already
                // mapped to ''.
                Rst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                while (!Rst.EOF)
                {
                    sSQL = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,Content,ActionID,Align,Params,ActionText,CustomFieldParams) " +
                    " VALUES ($1$,$2$,$3$,$4$,$5$,'$6$','$7$',$8$,$9$)";
                    // Only MemberID changes; Row, Col and all content values are taken from the
                    // source record.
                    sSQL = sSQL.Replace("$1$", DataTypeFunctions.gsCStr(NewSectionID));
                    sSQL = sSQL.Replace("$2$", DataTypeFunctions.gsCStr(Rst.get_Fields("Row").lValue));
                    sSQL = sSQL.Replace("$3$", DataTypeFunctions.gsCStr(Rst.get_Fields("Col").lValue));
                    sSQL = sSQL.Replace("$4$", DataTools.gsStr2Sql(Rst.get_Fields("Content").sValue));
                    sSQL = sSQL.Replace("$5$", DataTypeFunctions.gsCStr(Rst.get_Fields("Actionid").lValue));
                    // Align and Params sit inside quotes in the template, so only their single
                    // quotes are doubled.
                    sSQL = sSQL.Replace("$6$", StringFunctions.Replace(Rst.get_Fields("Align").sValue, "'", "''", true));
                    sSQL = sSQL.Replace("$7$", StringFunctions.Replace(Rst.get_Fields("Params").sValue, "'", "''", true));
                    sSQL = sSQL.Replace("$8$", DataTools.gsStr2Sql(Rst.get_Fields("NewActionText").sValue));
                    try
                    {
                        // When the CustomFieldParams column cannot be read, the copy stores an
                        // empty string literal.
                        sSQL = sSQL.Replace("$9$", DataTools.gsStr2Sql(Rst.get_Fields("CustomFieldParams").sValue));
                    }
                    catch
                    {
                        sSQL = sSQL.Replace("$9$", "''");
                    }
                    // Each cell is inserted on its own, and a source member with no content gives
                    // a member row with no cells.
                    DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    lReturn = NewSectionID;
                    Rst.MoveNext();
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("Error in gnCopySection:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex;
            }
            return lReturn;

        }
        #endregion

        #region gbSectionSave_Server
        /// <summary>
        /// gbSectionSave
        /// </summary>
        /// <param name="sFormID"></param>
        /// <param name="sMemberID"></param>
        /// <param name="oXML"></param>
        /// <returns></returns>
        public static bool gbSectionSave_Server(ClientInfo oClientInfo, string sFormID, string sMemberID, XmlDocument oXML)
        {
            // Works like gbSectionSave, with differences in what gets written. INSERT does not cut
            // Content and does not write CustomFieldParams. UPDATE leaves CustomFieldParams and
            // Align untouched and does not copy NoSQLExecute from the XML. The return value is
            // again the result of the last statement.
            Recordset Rst;
            string sSQL;
            int RowCount = 0, ColCount = 0;
            string sWhere;
            XmlNode oRoot;
            string sSectionWidth, sSectionHeight,sParDefault;
            string  sColWidth, sRowHeight;
            int lDesignType;
            bool bOk = false;
            RowCount = 0;
            ColCount = 0;

            try
            {


                oRoot = oXML.documentElement;
                if (oRoot == null)
                    return false;
                sSQL = "SELECT DesignType " +
                       " FROM tdPrintFormsMemberTypes,tdPrintFormMembers" +
                       " WHERE " +
                       " tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " +
                       " AND MemberID=" + DataTypeFunctions.glCInt(sMemberID); ;
                Rst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                if (!Rst.EOF)
                    lDesignType = Rst.get_Fields("DesignType").lValue;
                else
                    lDesignType = -1;
                Rst.Close();
                // The rows are walked, skipped and numbered exactly as in gbSectionSave.
                foreach (XmlNode oSectionRow in oRoot.selectNodes("//wfSectionRow"))
                {
                    if (oSectionRow.childNodes().length == 0)  continue;
                    // The Section default Widths and Heights  by designtype 
                    
                    if (lDesignType == 0)
                    {
                        // For DesignType 0 the defaults are 100 divided by the field count,
                        // converted with glCInt, and height "2"; other types use empty strings.
                        sSectionWidth =
                            DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(
                                                            100d / oSectionRow.childNodes().length));
                        sSectionHeight = "2";
                    }
                    else
                    {
                        sSectionWidth = "";
                        sSectionHeight = "";
                    }

                    RowCount++;
                    ColCount = 0;
                    foreach (XmlNode oSectionField in oSectionRow.childNodes())
                    {
                        ColCount++;
                        sWhere = "";
                        // Row and column numbers are turned into text with gsCStr before being
                        // added to the where clause.
                        sWhere = "MemberID=" + DataTypeFunctions.glCInt(sMemberID) +
                                " AND Row=" + DataTypeFunctions.gsCStr(RowCount) +
                                " AND Col=" + DataTypeFunctions.gsCStr(ColCount);
                        if (DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", sWhere,
                                                  "*", PublicEnums.wfEnumDataSources.wfDataSourceData) == 0)
                        {
                            // New cells get Content, ActionID, ActionText and the two size tags in
                            // Params; Content is not cut to 200 characters here.
                            sSQL = "INSERT tdPrintFormsMemberContent " +
                                   "(MemberID,Row,Col,Content,ActionID,ActionText,Params) " +
                                   "VALUES (#1#,#2#,#3#,#4#,#5#,#6#,#7#)";
                            sSQL = sSQL.Replace("#1#", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sMemberID)));
                            sSQL = sSQL.Replace("#2#", DataTypeFunctions.gsCStr(RowCount));
                            sSQL = sSQL.Replace("#3#", DataTypeFunctions.gsCStr(ColCount));
                            sSQL = sSQL.Replace("#4#", DataTools.gsStr2Sql(oSectionField.selectSingleNode("Content").text));
                            sSQL = sSQL.Replace("#5#", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oSectionField.selectSingleNode("ActionID").text)));
                            sSQL = sSQL.Replace("#6#", DataTools.gsStr2Sql(oSectionField.selectSingleNode("ActionText").text));
                            sColWidth = DataTypeFunctions.gsCStr(ToolFunctions.gsGetColspanWidth(oXML, DataTypeFunctions.gsCStr(lDesignType), RowCount, ColCount));
                            sColWidth = (sColWidth.bIsNullOrEmpty() ? "ColWidth:" + sSectionWidth :
                                        "ColWidth:" + sColWidth);
                            sRowHeight = DataTypeFunctions.gsCStr(ToolFunctions.gsGetRowspanHeight(oXML, DataTypeFunctions.gsCStr(lDesignType), RowCount, ColCount));
                            sRowHeight = (sRowHeight.bIsNullOrEmpty() ? "RowHeight:" + sSectionHeight :
                                        "RowHeight:" + sRowHeight);
                            // As in gbSectionSave, the new Params hold only ColWidth and
                            // RowHeight, with commas turned into dots.
                            sParDefault = sColWidth + ";" + sRowHeight + ";";
                            sParDefault = sParDefault.Replace(",", ".");
                            sSQL = sSQL.Replace("#7#", DataTools.gsStr2Sql(sParDefault));
                            
                            bOk = (DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData)>0);
                            if (!bOk)
                            {
                                // A failed INSERT ends only the current row's column loop.
                                break;
                            }
                        }
                        else
                        {
                            // The UPDATE template puts Content, ActionText and Params inside
                            // quotes, so each value is escaped by replacing characters, not
                            // through gsStr2Sql.
                            sSQL = "UPDATE tdPrintFormsMemberContent SET Content='#4#',  " +
                                     "ActionID= #5#,  " +
                                     "ActionText= '#6#',  " +
                                     "Params= '#7#' " +
                                     "WHERE " + sWhere;
                            // Single quotes in Content are doubled.
                            sSQL = sSQL.Replace("#4#", StringFunctions.Replace(oSectionField.selectSingleNode("Content").text, "'", "''", true));
                            sSQL = sSQL.Replace("#5#", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oSectionField.selectSingleNode("ActionID").text)));
                            // Single quotes in ActionText are removed, not doubled. For example,
                            // "it's" is stored as "its".
                            sSQL = sSQL.Replace("#6#", StringFunctions.Replace(oSectionField.selectSingleNode("ActionText").text, "'", "", true));
                            Debug.Print(oSectionField.selectSingleNode("ActionText").text);
                            // The stored Params are loaded so that tags not handled below keep
                            // their values.
                            sParDefault = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintFormsMemberContent",
                                                                     sWhere, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            sColWidth = DataTypeFunctions.gsCStr(ToolFunctions.gsGetColspanWidth(oXML, DataTypeFunctions.gsCStr(lDesignType), RowCount, ColCount));
                            // An empty span width falls back to the row default, and commas then
                            // become dots.
                            sColWidth = StringFunctions.Replace((sColWidth.bIsNullOrEmpty() ? sSectionWidth : sColWidth), ",",".",true);


                            sRowHeight = DataTypeFunctions.gsCStr(ToolFunctions.gsGetRowspanHeight(oXML, DataTypeFunctions.gsCStr(lDesignType), RowCount, ColCount));
                            sRowHeight = StringFunctions.Replace((sRowHeight.bIsNullOrEmpty() ? sSectionHeight : sRowHeight), ",",".",true);

                            // The size tags are replaced where they stand, or appended when
                            // missing.
                            sParDefault = gsSetTagValue(sParDefault, "ColWidth", ref sColWidth);
                            sParDefault = gsSetTagValue(sParDefault, "RowHeight", ref sRowHeight);

                            //keep other control Attributes
                            string sParNew;

                            sParNew = oSectionField.selectSingleNode("Params").text;

                            // Display tags from the XML overwrite the stored ones; a tag the XML
                            // lacks is written with an empty value.
                            sParDefault = msSetTagValue(sParDefault, "FontHeight", gsGetTagValue(sParNew, "FontHeight"));
                            sParDefault = msSetTagValue(sParDefault, "PosTypeToShow", gsGetTagValue(sParNew, "PosTypeToShow"));
                            sParDefault = msSetTagValue(sParDefault, "ShowDate", gsGetTagValue(sParNew, "ShowDate"));
                            sParDefault = msSetTagValue(sParDefault, "DateON", gsGetTagValue(sParNew, "DateON"));
                            sParDefault = msSetTagValue(sParDefault, "BGColor", gsGetTagValue(sParNew, "BGColor"));
                            sParDefault = msSetTagValue(sParDefault, "ColSpan", gsGetTagValue(sParNew, "ColSpan"));
                            sParDefault = msSetTagValue(sParDefault, "RowSpan", gsGetTagValue(sParNew, "RowSpan"));
                            sParDefault = msSetTagValue(sParDefault, "Nobreak", gsGetTagValue(sParNew, "Nobreak"));
                            sParDefault = msSetTagValue(sParDefault, "Border", gsGetTagValue(sParNew, "Border"));
                            sParDefault = msSetTagValue(sParDefault, "CellPadding", gsGetTagValue(sParNew, "CellPadding"));
                            sParDefault = msSetTagValue(sParDefault, "BorderColor", gsGetTagValue(sParNew, "BorderColor"));
                            sParDefault = msSetTagValue(sParDefault, "GroupTypeToShow", gsGetTagValue(sParNew, "GroupTypeToShow"));
                            // Single quotes in the whole merged Params string are doubled to fit
                            // the quoted placeholder.
                            sSQL = sSQL.Replace("#7#", StringFunctions.Replace(sParDefault, "'", "''", true));
                            // Each UPDATE result overwrites bOk.
                            bOk = (DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData) > 0);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged under this method's name and rethrown.
                oClientInfo.LogSysEvent("Error in gbSectionSave_Server:" + StringFunctions.vbCrLf() +
                                        ex.Message);
                throw ex;
            }
            return bOk;
        }
        #endregion



    }
 }
