/*
 * Reads, writes and copies print form definitions kept in tdPrintForms (one row per form, holding
 * Params, Margins, PageSize and DesignType) and linked to sections in tdPrintFormMembers through
 * tdPrintFormsSettings rows keyed by FormID and Sequence. gsFormExport turns a form and its
 * ordered sections into wfFormPage XML, and both gbFormImport overloads read that same layout back
 * into a new or existing form. Import relies on gnCreateNewForm to make the form row and on
 * gbSetFormMember to link each imported section. gbFormSave writes dialog values back inside one
 * transaction, and glCopyForm duplicates a form row together with its links. Every public method
 * logs a failure through LogSysEvent with its own name and then rethrows.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Permissions;
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;



namespace dorrador.BusinessTasks.PrintServices
{
  /// <summary>
  /// Has only static members, so callers pass a ClientInfo on each call and the class itself keeps
  /// no state between calls.
  /// </summary>
  public class Form
  {
    /// <summary>
    /// New forms get this Params string only when their design type is "-1". It is a list of
    /// Name:Value tags separated by semicolons, and gbFormSave later rewrites these tags one at a
    /// time.
    /// </summary>
    const string csStdFormParams = "AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;";


    /// <summary>
    /// Builds the text by appending to one buffer: a wfForm element holding the form row as
    /// recordset XML, then a wfSections element. Each section in it carries its PageDisplayParams
    /// in CDATA, followed by the output of Section.gsSectionExport for that member. An unknown
    /// FormID appends nothing.
    /// </summary>
    public static string gsFormExport(ClientInfo oClientInfo, Int32 lFormID)
    {
      Sys.Data.Recordset ors1, ors2;
      FastString osText = new FastString();

      try
      {
        string sSQL = "SELECT * FROM tdPrintForms WHERE FormID=" + lFormID;
        ors1 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
        if (!ors1.EOF)
        {
          osText.bAppend("<wfFormPage>" + StringFunctions.vbCrLf());
          osText.bAppend("<wfForm>" + StringFunctions.vbCrLf());
          osText.bAppend(DataTools.gsRecordset2Xml(ors1, true) + StringFunctions.vbCrLf());
          osText.bAppend("</wfForm>" + StringFunctions.vbCrLf());

          // The alias is needed because tdPrintForms also has a PageDisplayParams column, which
          // gbFormSave writes, so SELECT * returns two columns with that name. Sorting by Sequence
          // keeps the export in form order, and import renumbers sections 1..n in document order.
          sSQL = "SELECT *,tdPrintFormsSettings.PageDisplayParams as SectionPageDisplayParams FROM tdPrintForms,tdPrintFormMembers,tdPrintFormsSettings  WHERE(tdPrintFormMembers.MemberID = tdPrintFormsSettings.MemberID) AND tdPrintFormsSettings.FormID=tdPrintForms.FormID AND tdPrintForms.FormID=" + lFormID + " ORDER BY tdPrintFormsSettings.Sequence";
          
          osText.bAppend("<wfSections>"+StringFunctions.vbCrLf());

          ors2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
          while (!ors2.EOF)
          {
            osText.bAppend("<wfSection>" + StringFunctions.vbCrLf());

            osText.bAppend("<PageDisplayParams>");
            osText.bAppend("<![CDATA["+ ors2["SectionPageDisplayParams"].sValue +"]]>");
            osText.bAppend("</PageDisplayParams>" + StringFunctions.vbCrLf());
            
            osText.bAppend(StringFunctions.vbCrLf());
            osText.bAppend(Section.gsSectionExport(oClientInfo, ors2["MemberID"].lValue));
            osText.bAppend("</wfSection>" + StringFunctions.vbCrLf());
            ors2.MoveNext();
          }

          osText.bAppend("</wfSections>" + StringFunctions.vbCrLf());
          osText.bAppend("</wfFormPage>" + StringFunctions.vbCrLf());
        }
        return osText.sString;

      }
      catch (Exception e)
      {
        // Logs the message, then passes the same exception on to the caller.
        oClientInfo.LogSysEvent("Error in gsFormExport:" + StringFunctions.vbCrLf() + e.Message);
        throw e;
      }
    }

    /// <summary>
    /// Replaces the five entity names in turn and returns "" for null or empty input. Because
    /// &amp;amp; is replaced first, "&amp;amp;lt;" ends up as "&lt;".
    /// </summary>
    static string msXMLDecode(ref string sValue)
    {
      if (sValue.bIsNullOrEmpty()) return "";
      string sResult = sValue;
      if (sResult.bIsNotNullOrEmpty())
      {
        sResult = StringFunctions.Replace(sResult, "&amp;", "&", false);
        sResult = StringFunctions.Replace(sResult, "&lt;", "<", false);
        sResult = StringFunctions.Replace(sResult, "&gt;", ">", false);
        // &apos; becomes a backslash followed by a quote, not a bare quote.
        sResult = StringFunctions.Replace(sResult, "&apos;", "\\'", false);
        sResult = StringFunctions.Replace(sResult, "&quot;", "\"", false);
      }
      return sResult;
    }


    /// <summary>
    /// Loads the file as ANSI text and returns false if it cannot be opened or parsed. When lFormID
    /// is 0, a new form is created here and its ID goes back to the caller through the ref
    /// parameter.
    /// </summary>
    public static bool gbFormImport(ClientInfo oClientInfo, string sFileName, ref Int32 lFormID, bool bOverride, string sNewFormDesc,string sDesignType)
    {
      // "0" is the same default that gnCreateNewForm uses for the DesignType column.
      if (sDesignType.bIsNullOrEmpty()) sDesignType = "0";

      FileReader oF = FileSystem.OpenTextFileANSI(sFileName);
      if (oF == null) return false;
      string sText = oF.ReadAll();

      XmlDocument oXml = new XmlDocument();
      if (!oXml.loadXML(sText)) return false;
      if (lFormID== 0)
      {
        // With no description given, the name becomes the exported FormDesc plus "_" plus the
        // current time.
        if (sNewFormDesc.bIsNullOrEmpty()) sNewFormDesc = oXml.selectSingleNode("//FormDesc").text + "_" + System.DateTime.Now;
        lFormID = gnCreateNewForm(oClientInfo, sNewFormDesc, sDesignType);
        // Forces the next overload to use this new form rather than create a second one. It also
        // makes that overload delete the placeholder settings row that gnCreateNewForm inserted.
        bOverride = true;
      }
      return gbFormImport(oClientInfo, oXml , lFormID, bOverride, sNewFormDesc);
      
    }

    /// <summary>
    /// Returns false when there is no wfFormPage node. Otherwise it fills a target form, either an
    /// existing one or a newly created one, from the wfForm values. Each wfSection becomes a new
    /// member row and is linked at Sequence 1, 2, 3 and so on.
    /// </summary>
    public static bool gbFormImport(ClientInfo oClientInfo, XmlDocument oXML, Int32 lFormID=0, bool bOverride=false, string sNewFormDesc="")
    {

     
      string sSQL;
      Int32 lMemberID = 0, lSequence = 0;
      

      XmlNode oXMLNode, onModNode;
      XmlDocument oSecXML= new XmlDocument();
      Int32 lCount;

      string sDesignType;
      string sPageDisplayParams="";

      try
      {
        oXMLNode = oXML.selectSingleNode("//wfFormPage");
        if (oXMLNode == null) return false;

        onModNode = oXMLNode.selectSingleNode("//wfForm");
        // This exported design type is passed on to gnCreateNewForm and to every gbSetFormMember
        // call.
        sDesignType = onModNode.selectSingleNode("//DesignType").text;
   
        // Overwriting needs both the flag and a positive ID. For example, bOverride true with
        // lFormID 0 still creates a new form.
        if (bOverride && lFormID > 0)
        {
          // Only the links are removed. Member rows that were linked before stay in
          // tdPrintFormMembers, and fresh ones are created below.
          sSQL = "DELETE tdPrintFormsSettings "
            + " WHERE FormID=" + lFormID;
          DataMethods2.glDBExecute(oClientInfo, sSQL);
          // From here lCount is the target FormID in both branches.
          lCount = lFormID;
          // This description also names every section created at the glCreateNewSection call
          // below, so the existing FormDesc is read when none is given.
          if (sNewFormDesc.bIsNullOrEmpty()) sNewFormDesc = DataMethods.gsGetDBValue(oClientInfo, "FormDesc",
            "tdPrintForms", "FormID=" + DataTypeFunctions.glCInt(lFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
        else
        {
          if (sNewFormDesc.bIsNullOrEmpty()) sNewFormDesc = onModNode.selectSingleNode("//FormDesc").text + "_" + System.DateTime.Now;
          lCount = gnCreateNewForm(oClientInfo, sNewFormDesc, sDesignType);
        }

        // Copies the form-level Params, Margins and PageSize text from the XML onto the target
        // row.
        sSQL = "UPDATE tdPrintForms "
          + " SET Params=" + onModNode.selectSingleNode("//Params").text.gs2Sql() + " , Margins=" + onModNode.selectSingleNode("//Margins").text.gs2Sql()+ " , PageSize=" + onModNode.selectSingleNode("//PageSize").text.gs2Sql()
          + " WHERE FormID=" + lCount;
        DataMethods2.glDBExecute(oClientInfo, sSQL);

        onModNode = oXMLNode.selectSingleNode("//wfSections");
        foreach (dorrador.Sys.Xml.XmlNode oNode in oXMLNode.selectSingleNode("//wfSections").childNodes())
        {
          // Every imported section gets a new MemberID, even when an existing form is being
          // overwritten.
          lMemberID = Section.glCreateNewSection(oClientInfo, sNewFormDesc, oNode.selectSingleNode(".//MemberType").text);
          oSecXML = new XmlDocument();
          // A separate document holds just this section, so the "//" queries below and in
          // gbSectionImport stay inside it.
          oSecXML.loadXML(oNode.xml);

          try {
            // Removes CRLF pairs from the CDATA text. If the node is missing, the exception is
            // ignored so the import carries on.
            sPageDisplayParams = StringFunctions.Replace(oSecXML.selectSingleNode("//PageDisplayParams").text, StringFunctions.vbCrLf(), "", true);
          } catch (Exception E)
          {

          }

          Section.gbSectionImport(oClientInfo, DataTypeFunctions.gsCStr(lMemberID), oSecXML);
          oSecXML = null;
          // Numbers sections 1..n in the order they appear in the XML.
          lSequence = lSequence + 1;
          // For a newly created form, Sequence 1 already holds the placeholder link from
          // gnCreateNewForm, so gbSetFormMember updates that row instead of adding a second one.
          gbSetFormMember(oClientInfo,DataTypeFunctions.gsCStr(lCount), DataTypeFunctions.gsCStr(lMemberID),DataTypeFunctions.gsCStr(lSequence), sDesignType, sPageDisplayParams);

        }

        return true;
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent("Error in gbFormImport:" + StringFunctions.vbCrLf() + e.Message);
        throw e;
      }
    }



    /// <summary>
    /// Takes the next ID and adds the current time to the name if that FormDesc already exists. It
    /// inserts the form row with default page size and margins, and retries without the Margins
    /// column if that insert throws. It then links the smallest existing MemberID at Sequence 1 and
    /// returns the new ID.
    /// </summary>
    public static Int32 gnCreateNewForm(ClientInfo oClientInfo, string sFormName,string sDesignType="0")
    {

      string sSQL;
      Int32 lFormID, lLastFormID, lLastSecMemberID = 0;
      Int32 lResult = 0;
      try
      {
        lLastFormID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdPrintForms");
        try
        {
          if (DataMethods.gbDBExists(oClientInfo, "FormID",
                        "tdPrintForms", "FormDesc=" + DataTools.gsStr2Sql(sFormName), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) 
                        sFormName += DataTypeFunctions.gsCStr(System.DateTime.Now);

          sSQL = "INSERT tdPrintForms (FormID,FormDesc,PageSize, Params, DesignType, Margins) " 
          + " VALUES ($1$,'$2$','$3$','$4$',$5$, '$6$')";
          sSQL = StringFunctions.Replace(sSQL, "$1$", lLastFormID, true);
          // Quotes are doubled before the 100-character cut. For example, a 99-character name
          // containing one quote becomes 100 characters and loses its last character.
          sSQL = StringFunctions.Replace(sSQL, "$2$", StringFunctions.Left(StringFunctions.Replace(sFormName,"'","''",true),100), true);
          sSQL = StringFunctions.Replace(sSQL, "$3$", "A4-hoch;17;25", true);
          sSQL = StringFunctions.Replace(sSQL, "$4$",  BasicFunctions.IIf(sDesignType == "-1" ,csStdFormParams, ""), true);
          // The design type goes through an integer conversion, so it is inserted as an unquoted
          // number.
          sSQL = StringFunctions.Replace(sSQL, "$5$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sDesignType)), true);
          sSQL = StringFunctions.Replace(sSQL, "$6$", "0,1;0,1;0,1;0,1;cm", true);

          if (DataMethods2.glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0)
            lResult = lLastFormID;
        }
        catch
        { 
          sSQL = "INSERT tdPrintForms (FormID,FormDesc,PageSize, Params, DesignType) " 
          + " VALUES ($1$,'$2$','$3$','$4$',$5$)";
          sSQL = StringFunctions.Replace(sSQL, "$1$", lLastFormID, true);
          sSQL = StringFunctions.Replace(sSQL, "$2$", StringFunctions.Left(StringFunctions.Replace(sFormName,"'","''",true),100), true);
          sSQL = StringFunctions.Replace(sSQL, "$3$", "A4-hoch;17;25", true);
          sSQL = StringFunctions.Replace(sSQL, "$4$", BasicFunctions.IIf(sDesignType == "-1", csStdFormParams, ""), true);
          sSQL = StringFunctions.Replace(sSQL, "$5$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sDesignType)), true);
          if (DataMethods2.glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0)
            lResult = lLastFormID;
        }

        // Asks tdPrintFormMembers for MIN(MemberID), with 0 given as the default argument, and
        // uses the result as the section for the placeholder link.
        lLastSecMemberID = DataMethods.glGetDBValue(oClientInfo,
          "MIN(MemberID)", 
          "tdPrintFormMembers", "", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        // lFormID is reused here as the sequence number 1.
        lFormID = 1;
        sSQL = "INSERT tdPrintFormsSettings (FormID,MemberID,Sequence) "
        +" VALUES ($1$,$2$,$3$)";
        sSQL = StringFunctions.Replace(sSQL, "$1$", lLastFormID, true);
        sSQL = StringFunctions.Replace(sSQL, "$2$", DataTypeFunctions.gsCStr(lLastSecMemberID), true);
        sSQL = StringFunctions.Replace(sSQL, "$3$", DataTypeFunctions.gsCStr(lFormID), true);
        DataMethods2.glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        lResult=lLastFormID;
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent("Error in gnCreateNewForm:" + StringFunctions.vbCrLf() + e.Message);
        throw e;
      }
      return lResult;
    }

    /// <summary>
    /// Returns false without writing anything if the MemberID has no row in tdPrintFormMembers. A
    /// settings row is identified by FormID and Sequence. If one exists, it is pointed at the new
    /// member, and its PageDisplayParams is replaced only when a non-empty value is given.
    /// Otherwise a row is inserted, with or without PageDisplayParams.
    /// </summary>
    public static bool gbSetFormMember(ClientInfo oClientInfo, string sFormID, string sMemberID, string sSequence,string sDesignType="0", 
                                        string sPageDisplayParams="")
    {
      try
      {
        string sSQL;
        string sKeySeqFilter = "MemberID=" + DataTypeFunctions.glCInt(sMemberID);
        if (DataMethods.glGetDBCount(oClientInfo, "tdPrintFormMembers", sKeySeqFilter, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)==0)  return false;

        sKeySeqFilter = "Sequence=" + DataTypeFunctions.glCInt(sSequence) +
            " AND FormID=" + DataTypeFunctions.glCInt(sFormID);
        if (DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsSettings",  sKeySeqFilter, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)>0)
          sSQL = "UPDATE tdPrintFormsSettings" +
                 " SET MemberID=" + DataTypeFunctions.glCInt(sMemberID) + 
                    BasicFunctions.IIf(sPageDisplayParams.bIsNotNullOrEmpty(), ", PageDisplayParams=" + DataTools.gsStr2Sql(sPageDisplayParams), "") +
                 " WHERE " + sKeySeqFilter;
        else
          if (sPageDisplayParams.bIsNullOrEmpty())
          sSQL =  "INSERT tdPrintFormsSettings ( FormID,MemberID,Sequence )"
                + " VALUES ("
                + DataTypeFunctions.glCInt(sFormID) + ","
                + DataTypeFunctions.glCInt(sMemberID) + ","
                + DataTypeFunctions.glCInt(sSequence) + ")";
          else
          sSQL = "INSERT tdPrintFormsSettings ( FormID,MemberID,Sequence,PageDisplayParams )"
                + " VALUES ("
                + DataTypeFunctions.glCInt(sFormID) + ","
                + DataTypeFunctions.glCInt(sMemberID) + ","
                + DataTypeFunctions.glCInt(sSequence) + "," +
                DataTools.gsStr2Sql(sPageDisplayParams) + ")";

        DataMethods2.glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        return true;
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent("Error in gbSetFormMember:" + StringFunctions.vbCrLf() + e.Message);
        throw e;
      }
    }

    /// <summary>
    /// Converts the text ID with glCInt and hands over to the integer overload.
    /// </summary>
    public static bool gbFormSave(
     ClientInfo oClientInfo,
     string sFormID,
     XmlDocument oXML
   )
    {
      return gbFormSave(oClientInfo,DataTypeFunctions.glCInt(sFormID), oXML);
    }

    /// <summary>
    /// Reads the dialog values under //Call/Params/DlgParams. It updates margins, Params, page size
    /// and optionally PageDisplayParams on the form row, then rebuilds its section links. All
    /// writes share one transaction, which is rolled back, logged and rethrown on any escaping
    /// exception.
    /// </summary>
    public static bool gbFormSave(
          ClientInfo oClientInfo,
          Int32 lFormID,
          XmlDocument oXML
        )
    {

      string sMDBSQL;
      XmlNode onModNode;
      string sSections, sPageSize,sFormParams, sKeySeqFilter;
      Int32 lSeqCount, lSeqCol;
      bool bResult = false;
      try
      {
        onModNode = oXML.selectSingleNode("//Call/Params/DlgParams");
        // Despite its name, sSections collects the margins as "left;right;top;bottom;unit", the
        // same shape gnCreateNewForm stores by default.
        sSections = onModNode.selectSingleNode("txtMarginLeft").text;
        sSections = sSections + ";" + onModNode.selectSingleNode("txtMarginRight").text;
        sSections = sSections + ";" + onModNode.selectSingleNode("txtMarginTop").text;
        sSections = sSections + ";" + onModNode.selectSingleNode("txtMarginBottom").text;
        sSections = sSections + ";" + onModNode.selectSingleNode("cboUnit").text;

        // Starts from the stored Params so that tags this dialog does not send keep their values.
        // Each msSetTagValue call sets one named tag.
        sFormParams = DataMethods.gsGetDBValue(oClientInfo, "Params","tdPrintForms", "FormID=" + lFormID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        sFormParams = ToolFunctions.msSetTagValue(sFormParams, "AutoPB", onModNode.selectSingleNode("chkAutoPB").text);
        sFormParams = ToolFunctions.msSetTagValue(sFormParams, "DefaultFontHeight", onModNode.selectSingleNode("cboFontSize").text);
        sFormParams = ToolFunctions.msSetTagValue(sFormParams, "PosDocHeight", onModNode.selectSingleNode("cboPosDocHeight").text);
        sFormParams = ToolFunctions.msSetTagValue(sFormParams, "PBFactor", onModNode.selectSingleNode("cboPBFactor").text);

        // Optional controls are written only when present, so an absent control leaves the stored
        // tag alone.
        if (onModNode.selectSingleNode("cboFontFamily") != null)
          sFormParams = ToolFunctions.msSetTagValue(sFormParams, "FontFamily", onModNode.selectSingleNode("cboFontFamily").text);
        if (onModNode.selectSingleNode("chkDebug") != null)
          sFormParams = ToolFunctions.msSetTagValue(sFormParams, "Debug", onModNode.selectSingleNode("chkDebug").text);

        if (onModNode.selectSingleNode("chkCustomDebug") != null)
          sFormParams = ToolFunctions.msSetTagValue(sFormParams, "CustomDebug", onModNode.selectSingleNode("chkCustomDebug").text);


        if (onModNode.selectSingleNode("txtDocID") != null)
          sFormParams = ToolFunctions.msSetTagValue(sFormParams, "DocID", onModNode.selectSingleNode("txtDocID").text);
        if (onModNode.selectSingleNode("txtDocBackgroundHeight") != null)
          sFormParams = ToolFunctions.msSetTagValue(sFormParams, "DocBackgroundHeight", onModNode.selectSingleNode("txtDocBackgroundHeight").text);
        if (onModNode.selectSingleNode("txtDocBackgroundWidth") != null)
          sFormParams = ToolFunctions.msSetTagValue(sFormParams, "DocBackgroundWidth", onModNode.selectSingleNode("txtDocBackgroundWidth").text);
        if (onModNode.selectSingleNode("chkPrintDoc") != null)
          sFormParams = ToolFunctions.msSetTagValue(sFormParams, "DocPrint", onModNode.selectSingleNode("chkPrintDoc").text);
        if (onModNode.selectSingleNode("chkAutoClip") != null)
          sFormParams = ToolFunctions.msSetTagValue(sFormParams, "AutoClip", onModNode.selectSingleNode("chkAutoClip").text);

        // Every database write from here up to the commit belongs to this transaction.
        oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

        sMDBSQL = "UPDATE $TABLE$ SET $1$ = $2$,    $3$ = $4$  WHERE FormID=" + lFormID;
        sMDBSQL = StringFunctions.Replace(sMDBSQL, "$TABLE$","tdPrintForms",true);
        sMDBSQL = StringFunctions.Replace(sMDBSQL, "$1$", "Margins", true);
        sMDBSQL = StringFunctions.Replace(sMDBSQL, "$2$", sSections.gs2Sql(), true);
        sMDBSQL = StringFunctions.Replace(sMDBSQL, "$3$", "Params", true);
        sMDBSQL = StringFunctions.Replace(sMDBSQL, "$4$", sFormParams.gs2Sql(), true);

        bResult = DataMethods2.glDBExecute(oClientInfo, sMDBSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0;

        // The page size is stored as three parts separated by semicolons: size, width and height.
        sPageSize = onModNode.selectSingleNode("cboPageSize").text;
        sPageSize = sPageSize + ";" + onModNode.selectSingleNode("txtPageWidth").text;
        sPageSize = sPageSize + ";" + onModNode.selectSingleNode("txtPageHeight").text;


        sMDBSQL = "UPDATE $TABLE$ SET $1$ = $2$ WHERE FormID=" + lFormID;
        sMDBSQL = StringFunctions.Replace(sMDBSQL, "$TABLE$", "tdPrintForms", true);
        sMDBSQL = StringFunctions.Replace(sMDBSQL, "$1$", "PageSize", true);
        sMDBSQL = StringFunctions.Replace(sMDBSQL, "$2$", sPageSize.gs2Sql(), true);


        bResult = DataMethods2.glDBExecute(oClientInfo, sMDBSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0;

        // The control name is matched exactly as spelled. The form's PageDisplayParams changes
        // only when this control is present.
        if (onModNode.selectSingleNode("cboPageDsplay") != null)
        {
          sMDBSQL = "UPDATE $TABLE$ SET $1$ = $2$ WHERE FormID=" + lFormID;
          sMDBSQL = StringFunctions.Replace(sMDBSQL, "$TABLE$", "tdPrintForms", true);
          sMDBSQL = StringFunctions.Replace(sMDBSQL, "$1$", "PageDisplayParams", true);
          sMDBSQL = StringFunctions.Replace(sMDBSQL, "$2$", onModNode.selectSingleNode("cboPageDsplay").text.gs2Sql(), true);


          bResult = DataMethods2.glDBExecute(oClientInfo, sMDBSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0;

        }
        sMDBSQL = "DELETE FROM tdPrintFormsSettings WHERE FormID=" + lFormID;
        // From here results are combined with &=. So the return is true only if the last plain
        // assignment succeeded and the delete plus each later insert or update affected a row. A
        // form with no links makes the delete affect 0 rows and the result false.
        bResult &= DataMethods2.glDBExecute(oClientInfo, sMDBSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0;
        lSeqCount = 1;
        // Each child node whose name starts with CBOSEC (case-insensitive) becomes one link,
        // numbered by document order rather than by any number in its name. For example, cboSec2
        // before cboSec1 gives them Sequences 1 and 2.
        foreach (dorrador.Sys.Xml.XmlNode oNode in onModNode.childNodes())
        {
          if (StringFunctions.UCase(StringFunctions.Left(oNode.nodeName, 6)) == "CBOSEC")
          {

            sMDBSQL = "INSERT tdPrintFormsSettings (FormID,MemberID,Sequence) "
            + " VALUES ($1$,$2$,$3$)";
            sMDBSQL = StringFunctions.Replace(sMDBSQL, "$1$", DataTypeFunctions.gsCStr(lFormID), true);
            sMDBSQL = StringFunctions.Replace(sMDBSQL, "$2$", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oNode.text)), true);

            sMDBSQL = StringFunctions.Replace(sMDBSQL, "$3$", DataTypeFunctions.gsCStr(lSeqCount), true);
            bResult &= DataMethods2.glDBExecute(oClientInfo, sMDBSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0;
            lSeqCount = lSeqCount + 1;
          }
        }


        lSeqCol = 1;
        // The n-th TXTPAGEDISPLAYPARAMS node updates the row with Sequence n, pairing it with the
        // n-th CBOSEC node. Semicolons are stored as commas, so "a;b" becomes "a,b". An error on
        // one node is caught so the rest of the save continues.
        foreach (dorrador.Sys.Xml.XmlNode oNode in onModNode.childNodes())
        {
          try
          {
            if (StringFunctions.UCase(StringFunctions.Left(oNode.nodeName, 20)) == "TXTPAGEDISPLAYPARAMS")
            {
              sKeySeqFilter = " FormID=" + DataTypeFunctions.glCInt(lFormID) +
                        " AND Sequence=" + DataTypeFunctions.glCInt(lSeqCol);
              sMDBSQL = "UPDATE tdPrintFormsSettings ";
              sMDBSQL = sMDBSQL + " SET PageDisplayParams=" + StringFunctions.Replace(oNode.text,";",",",true).gs2Sql();
              sMDBSQL = sMDBSQL + " WHERE " + sKeySeqFilter;
              bResult &= DataMethods2.glDBExecute(oClientInfo, sMDBSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0;
              lSeqCol = lSeqCol + 1;
            }
          }
          catch (Exception osE)
          {
          }
        }

        // Commits only after every link has been rebuilt.
        oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
      }
      catch (Exception e)
      {
        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
        oClientInfo.LogSysEvent("Error in gbFormSave:" + StringFunctions.vbCrLf() + e.Message);
        throw e;
      }
      return bResult;
    }

    

    /// <summary>
    /// Copies the form row with a new FormID and FormDesc, where a name already in use gets the
    /// current time appended. It returns 0 if the source is missing or the insert affects no row.
    /// It then copies each settings row, pointing at the same MemberID or at a section copied by
    /// Section.glCopySection when bCopySections is set.
    /// </summary>
    public static Int32 glCopyForm(ClientInfo oClientInfo, Int32 lFormIDFrom, string sFormName,
                  bool bCopySections = false)
    {

      string sSQL;
      Recordset ors1;
      Int32 lLastFormID;

      DynamicObject oTab;
      string sCols = "";
      string sVals = "";

      Int32 lResult = 0;
      Int32 lFormSecID;
      try
      {
        lLastFormID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdPrintForms");
        if (DataMethods.gbDBExists(oClientInfo, "FormID",
                      "tdPrintForms", "FormDesc=" + DataTools.gsStr2Sql(sFormName), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) sFormName += DataTypeFunctions.gsCStr(System.DateTime.Now);

        ors1 = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPrintForms", "FormID=" + lFormIDFrom, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

        if (ors1.EOF)
        {

          return 0;
        }

        oTab = new DynamicObject();
        sCols = "";
        sVals = "";
        // The dynamic object is loaded from the source row, and only FormID and FormDesc are
        // replaced before the column and value lists are built.
        DynamicObjectTools.gbInit(oTab, ors1);
        oTab.set_Prop("FormID", lLastFormID);
        oTab.set_Prop("FormDesc", sFormName);
        DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oTab, ors1, "", ref sCols, ref sVals);

        sSQL = "INSERT INTO tdPrintForms(" + sCols + ") VALUES (" + sVals + ")";
        if (DataMethods2.glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0)
          lResult = lLastFormID;
        else
          return 0;

        sSQL = "SELECT * FROM tdPrintFormsSettings WHERE FormID=" + lFormIDFrom;
        ors1 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

        while (!ors1.EOF)
        {
          sSQL = "INSERT  tdPrintFormsSettings (FormID,MemberID,Sequence,PageDisplayParams)" +
            " VALUES ($1$,$2$,$3$,$4$)";
          sSQL = StringFunctions.Replace(sSQL, "$1$", lLastFormID, true);
          // Without bCopySections, both forms link the same member rows, so a change to a section
          // shows in both.
          if (bCopySections)
          {
            lFormSecID = Section.glCopySection(oClientInfo, ors1.get_Fields("MemberID").lValue, sFormName);
            sSQL = StringFunctions.Replace(sSQL, "$2$", DataTypeFunctions.gsCStr(lFormSecID), true);
          }
          else
            sSQL = StringFunctions.Replace(sSQL, "$2$", ors1.get_Fields("MemberID").sValue, true);
          sSQL = StringFunctions.Replace(sSQL, "$3$", ors1.get_Fields("Sequence").sValue, true);
          // MemberID and Sequence go in unquoted as numbers, while PageDisplayParams passes
          // through gs2Sql.
          sSQL = StringFunctions.Replace(sSQL, "$4$", ors1.get_Fields("PageDisplayParams").sValue.gs2Sql(), true);
          DataMethods2.glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
          ors1.MoveNext();
        }
        ors1.Close();


        lResult = lLastFormID;
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent("Error in gnCopyForm:" + StringFunctions.vbCrLf() + e.Message);
        throw e;
      }
      return lResult;
    }

    /// <summary>
    /// Returns the next tdPrintForms ID from the same source that gnCreateNewForm and glCopyForm
    /// draw on.
    /// </summary>
    public static Int32 glGetNextFormID(ClientInfo oClientInfo, Int32 lDesignType = 0)
    {
    

      try
      {
        return  Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdPrintForms");
   
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent("Error in glGetNextFormID:" + StringFunctions.vbCrLf() + e.Message);
        throw e;
      }


      
    }
  }
}
