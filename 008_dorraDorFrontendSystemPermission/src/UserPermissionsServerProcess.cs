/*
 * Builds a per-requester report of stored permissions by filling the temp table
 * tsTempUserPermissions with one row per permission found. bOpenServerProcess first deletes the
 * rows whose ReportingUser is the current user, so rows inserted later by mAddEntry start from an
 * empty set for that requester. bGetItemList supplies the permission kinds. bProcessItem is called
 * with one kind and a parameter string naming a user or group, and it calls mProcess for that
 * principal and, if asked, for each group it belongs to. mProcess reads the matching security
 * tables, turns codes and names into translated display text, and hands each row to mAddEntry,
 * which inserts it with a new record ID.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorraDor.FrontendSystem.Permission
{
  [VersionInfo("001.004.000", "$Id: UserPermissionsServerProcess.cs 65225 2017-11-08 10:32:19Z dev.user $")]
  public class UserPermissionsServerProcess : IServerProcess
  {
    /// <summary>
    /// Shared by the delete in bOpenServerProcess and the INSERT in mAddEntry. Rows are separated
    /// by the ReportingUser column, so clearing one requester's rows leaves other requesters' rows
    /// in place.
    /// </summary>
    private const string sTable = "tsTempUserPermissions";

    /// <summary>
    /// Removes only the rows whose ReportingUser equals the current user, with the name quoted
    /// through gsStr2Sql. Because of this, a new run does not add to the rows of an earlier run. It
    /// always returns true.
    /// </summary>
    public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
    {
      DataMethods2.glDBDelete(oClientInfo, sTable,"ReportingUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));

      return true;
    }

    /// <summary>
    /// Each semicolon-separated ID here is passed back as sItemID and must match a case label in
    /// mProcess exactly. Every listed ID has a case there. A new ID without a matching case would
    /// run without error but write no rows.
    /// </summary>
    public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
    {
      sItemList = "Division;Year;Task;TaskEntity;TaskWork;TaskInfoV;Data;Field;Rule;Record;RecordW;Tab;Phone";
      return true;
    }

    /// <summary>
    /// No batch-level setup is needed, since all state lives in the temp table. The method always
    /// succeeds.
    /// </summary>
    public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
    {
      return true;
    }

    /// <summary>
    /// sParams must hold at least four semicolon-separated parts: user, group, a flag for group
    /// expansion, and a flag passed to the group lookup. For example, "jd;;1;0" reports user jd
    /// together with jd's groups, and ";SALES;0;0" reports only group SALES. With fewer than four
    /// parts, UBound is below 3 and the method returns false without writing anything.
    /// </summary>
    public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
    {
      string[] asInput = sParams.Split(';');

      if (BasicFunctions.UBound(asInput) < 3)
        return false;

      string sUser = asInput[0];
      // 0 marks a user principal and -1 marks a group. The value is matched against the UserType
      // column of every security table and is stored unchanged by mAddEntry.
      int lUserType = 0;

      // An empty user part switches the principal to the group name in the second part.
      if (sUser.bIsNullOrEmpty())
      {
        sUser = asInput[1];
        lUserType = -1;
      }

      // Both flags are converted with gbCBool. Only the first decides whether groups are expanded.
      // The second is just passed on to the group lookup.
      bool bIsGroupPrincipal = asInput[2].gbCBool();
      bool bPrincipalIsUserGroup = asInput[3].gbCBool();

      if (bIsGroupPrincipal)
      {
        string[] asGroups;
        // A user principal gets its groups from gsGetUserGroups and a group principal gets its
        // parent groups from gsGetGroupGroups. Both return a semicolon-separated list.
        if (lUserType == 0)
          asGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser, bPrincipalIsUserGroup).Split(';');
        else
          asGroups = PermissionInfos.gsGetGroupGroups(oClientInfo, sUser, bPrincipalIsUserGroup).Split(';');

        // The principal's own entries are written first. Each group found is then processed with
        // type -1, so its rows carry UserType -1 and a group description.
        mProcess(oClientInfo, sItemID, sUser, lUserType);

        // UBound gives the last index, so the loop runs over every element of asGroups.
        for (int i = 0; i <= BasicFunctions.UBound(asGroups); i++)
          mProcess(oClientInfo, sItemID, asGroups[i], -1);
      }
      else
      {
        mProcess(oClientInfo, sItemID, sUser, lUserType);
      }

      return true;
    }

    public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
    {
      return true;
    }

    public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
    {
      return true;
    }

    /// <summary>
    /// sPermission is the item ID and selects one case. Each case filters on UserName and UserType,
    /// picks a translated caption for the kind, and walks the recordset until EOF. For every row it
    /// builds a display name (sDivision) and a value text (sPermDesc) and passes them to mAddEntry.
    /// An ID with no case falls through the switch and writes nothing.
    /// </summary>
    private void mProcess(ClientInfo oClientInfo, string sPermission, string sUser, int lUserType)
    {
      string sWhere;
      Recordset oRecordset;
      string sDivision;
      string sPermTypeDesc;
      string sPermDesc;

      switch (sPermission)
      {
        case "Division":
          // Division and Year read their own tables without a join. The key value is used both as
          // the permission name and as its description, and 0 is stored as DivisionNr.
          sWhere = "UserName=" + DataTools.gsStr2Sql(sUser) + " AND UserType=" + lUserType;
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Betriebsstätte");
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "DivisionNr,UserRight", "tsSecDivisionPermissionUsers", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            sDivision = oRecordset["DivisionNr"].sValue;
            sPermDesc = msPermDesc(oClientInfo, oRecordset["UserRight"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["DivisionNr"].sValue, sDivision, sPermDesc,0);
            oRecordset.MoveNext();
          }
          break;

        case "Year":
          sWhere = "UserName=" + DataTools.gsStr2Sql(sUser) + " AND UserType=" + lUserType;
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Geschäftsjahr");
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "FinancialYear,UserRight", "tsSecYearPermissionUsers", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            // The financial year value is used unchanged as the display name.
            sDivision = oRecordset["FinancialYear"].sValue;
            sPermDesc = msPermDesc(oClientInfo, oRecordset["UserRight"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["FinancialYear"].sValue, sDivision, sPermDesc,0);
            oRecordset.MoveNext();
          }
          break;

        case "Task":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          // Keeps out the name prefixes that the TaskEntity, TaskInfoV, TaskWork, Tab and Phone
          // cases select, so that "Task" lists only the remaining task permissions.
          sWhere = DataTools.gsClauseAnd(sWhere, "p.PermissionName NOT LIKE 'WorkPlace%'" +
            "  AND p.PermissionName NOT LIKE 'EntityMethod%'" +
            "  AND p.PermissionName NOT LIKE 'TabAccess_%'" +
            "  AND p.PermissionName NOT LIKE 'PhoneAccess_%'" +
            "  AND p.PermissionName NOT LIKE 'InfoView%'" +
            " "
            );
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Funktionalitäten");
          // The join supplies PermissionDesc from the definition table. The user table supplies
          // the right code and DivisionNr, which is passed through to the stored row.
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,pu.UserRight,pu.DivisionNr", "tsSecTaskPermissionUsers pu INNER JOIN tsSecTaskPermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            sDivision = oRecordset["PermissionDesc"].sValue;
            sPermDesc = msPermDesc(oClientInfo, oRecordset["UserRight"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "TaskEntity":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          // Entity method permissions are expected as prefix_entity_method. The display name is
          // built from two further lookups instead of PermissionDesc.
          sWhere = DataTools.gsClauseAnd(sWhere, "p.PermissionName LIKE 'EntityMethod%'");
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Methoden");
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,pu.UserRight,pu.DivisionNr", "tsSecTaskPermissionUsers pu INNER JOIN tsSecTaskPermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            string[] _as;
            string sEntity = "";
            string sMethod = "";
            _as = oRecordset["PermissionName"].sValue.Split('_');
            // The name needs at least three '_' parts. For example, "EntityMethod_Order_Print"
            // gives entity "Order" and method "Print". With fewer parts, both lookups run with
            // empty names.
            if (BasicFunctions.UBound(_as) > 1)
            {
              sEntity = _as[1];
              sMethod = _as[2];
            }
            // The method description comes from tsEntityMethods and the entity description from
            // tsEntities. Both are translated and joined as "entity - method".
            sMethod = DataMethods.gsGetDBValue(oClientInfo, "MethodDesc", "tsEntityMethods", "EntityName=" + DataTools.gsStr2Sql(sEntity) + " AND MethodName=" + DataTools.gsStr2Sql(sMethod));
            sMethod = Dictionary.gsTranslate(oClientInfo, sMethod);
            sEntity = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEntity));
            sEntity = Dictionary.gsTranslate(oClientInfo, sEntity);
            sDivision = sEntity + " - " + sMethod;
            sPermDesc = msPermDesc(oClientInfo, oRecordset["UserRight"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "TaskInfoV":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          sWhere = DataTools.gsClauseAnd(sWhere, "p.PermissionName LIKE 'InfoView%'");
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Infoviews");
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,pu.UserRight,pu.DivisionNr", "tsSecTaskPermissionUsers pu INNER JOIN tsSecTaskPermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            // Mid(10) cuts off the leading prefix of the permission name. The rest is the InfoView
            // key that is looked up in tsInfoViews.
            string sInfoviewName = oRecordset["PermissionName"].sValue.Mid( 10 );
            sDivision = DataMethods.gsGetDBValue(oClientInfo, "InfoViewDesc", "tsInfoViews", "InfoViewName=" + DataTools.gsStr2Sql(sInfoviewName));
            // If no description is found, the raw InfoView name is shown in square brackets so
            // that the row is still identifiable.
            if (sDivision.bIsNotNullOrEmpty())
              sDivision = Dictionary.gsTranslate(oClientInfo, sDivision);
            else
              sDivision = "[" + sInfoviewName + "]";

            sPermDesc = msPermDesc(oClientInfo, oRecordset["UserRight"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "TaskWork":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          sWhere = DataTools.gsClauseAnd(sWhere, "p.PermissionName LIKE 'Workplace_%'");
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Arbeitsplatz");
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,pu.UserRight,pu.DivisionNr", "tsSecTaskPermissionUsers pu INNER JOIN tsSecTaskPermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            // The text after the workplace prefix is passed to gsMenutreeItemDesc, and the menu
            // tree description it returns becomes the display name.
            string sMenuTreeKey = Entities.gsMenutreeItemDesc(oClientInfo, oRecordset["PermissionName"].sValue.Mid(11),"", true);
            sDivision = sMenuTreeKey;
            sPermDesc = msPermDesc(oClientInfo, oRecordset["UserRight"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "Tab":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          sWhere = DataTools.gsClauseAnd(sWhere, "p.PermissionName LIKE 'TabAccess_%'");
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "iPad/Tablet");
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,pu.UserRight,pu.DivisionNr", "tsSecTaskPermissionUsers pu INNER JOIN tsSecTaskPermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            string[] _as;
            string sModuleName = "";
            _as = oRecordset["PermissionName"].sValue.Split('_');
            // The second '_' part is taken as the module name. For example, "TabAccess_Orders"
            // gives "Orders", whose ModuleDesc is then read from tsTabModules and translated. A
            // name with no '_' leaves the module empty.
            if (BasicFunctions.UBound(_as) > 0)
              sModuleName = _as[1];

            sModuleName = DataMethods.gsGetDBValue(oClientInfo, "ModuleDesc", "tsTabModules", "ModuleName=" + DataTools.gsStr2Sql(sModuleName));
            sModuleName = Dictionary.gsTranslate(oClientInfo, sModuleName);
            sDivision = sModuleName;
            sPermDesc = msPermDesc(oClientInfo, oRecordset["UserRight"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "Phone":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          sWhere = DataTools.gsClauseAnd(sWhere, "p.PermissionName LIKE 'PhoneAccess_%'");
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "dorrador.Mobile");
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,pu.UserRight,pu.DivisionNr", "tsSecTaskPermissionUsers pu INNER JOIN tsSecTaskPermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            string[] _as;
            string sModuleName = "";
            _as = oRecordset["PermissionName"].sValue.Split('_');
            // Same parsing as the Tab case, except that the description comes from tsPhoneModules.
            if (BasicFunctions.UBound(_as) > 0)
              sModuleName = _as[1];

            sModuleName = DataMethods.gsGetDBValue(oClientInfo, "ModuleDesc", "tsPhoneModules", "ModuleName=" + DataTools.gsStr2Sql(sModuleName));
            sModuleName = Dictionary.gsTranslate(oClientInfo, sModuleName);
            sDivision = sModuleName;
            sPermDesc = msPermDesc(oClientInfo, oRecordset["UserRight"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "Field":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Dialogfeld");
          // Field permissions carry two separate right codes, read and update, and not a single
          // UserRight.
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,pu.UserRightRead,pu.UserRightUpdate,pu.DivisionNr", "tsSecFieldPermissionUsers pu INNER JOIN tsSecFieldPermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            sDivision = oRecordset["PermissionDesc"].sValue;
            // Each code goes through msPermDesc behind a translated label. For example, read 1 and
            // update 2 give the translations of "Lesen:", "Erteilt", "Ändern:" and "Verboten" in
            // the form "label value, label value".
            sPermDesc = Dictionary.gsTranslate(oClientInfo, "Lesen:") + " " + msPermDesc(oClientInfo, oRecordset["UserRightRead"].lValue) + ", "
              + Dictionary.gsTranslate(oClientInfo, "Ändern:") + " " + msPermDesc(oClientInfo, oRecordset["UserRightUpdate"].lValue);
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "Data":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Stammdaten");
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,pu.UserRightRead,pu.UserRightUpdate,pu.UserRightDelete,pu.UserRightInsert,pu.DivisionNr", "tsSecDataPermissionUsers pu INNER JOIN tsSecDataPermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            string[] _as;
            string sEntityName = "";
            // The prefix check is case-insensitive because the name is lower-cased first. For
            // "BaseEdit_Customer", the text after the prefix is "Customer", and its
            // ItemDescription is read from tsEntities.
            if (oRecordset["PermissionName"].sValue.LCase().Left(9) == "baseedit_")
            {
              sEntityName = oRecordset["PermissionName"].sValue.Mid(10);
              sEntityName = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEntityName));
            }
            // Runs when the name has no base-edit prefix or when no description was found. It
            // falls back to the second '_' part of the name as the entity to look up.
            if (sEntityName.bIsNullOrEmpty())
            {
              _as = oRecordset["PermissionName"].sValue.Split('_');
              if (BasicFunctions.UBound(_as) > 0)
              {
                sEntityName = _as[1];
                sEntityName = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sEntityName));
              }
            }
            sEntityName = Dictionary.gsTranslate(oClientInfo, sEntityName);
            sDivision = sEntityName;
            // The four right codes are always listed in the fixed order read, update, delete,
            // insert. Each one is translated through msPermDesc.
            sPermDesc = Dictionary.gsTranslate(oClientInfo, "Lesen:") + " " + msPermDesc(oClientInfo, oRecordset["UserRightRead"].lValue) + ", "
              + Dictionary.gsTranslate(oClientInfo, "Ändern:") + " " + msPermDesc(oClientInfo, oRecordset["UserRightUpdate"].lValue) + ", "
              + Dictionary.gsTranslate(oClientInfo, "Löschen:") + " " + msPermDesc(oClientInfo, oRecordset["UserRightDelete"].lValue) + ", "
              + Dictionary.gsTranslate(oClientInfo, "Einfügen:") + " " + msPermDesc(oClientInfo, oRecordset["UserRightInsert"].lValue)
              ;
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "Rule":
          sWhere = "pu.UserName=" + DataTools.gsStr2Sql(sUser) + " AND pu.UserType=" + lUserType;
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Regeln");
          // Rule permissions store a comparison and not a right code: ValueDesc from the
          // definition, plus CompareType and CompareValue from the user row.
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "p.PermissionName,p.PermissionDesc,p.ValueDesc,pu.CompareType,pu.CompareValue,pu.DivisionNr", "tsSecRulePermissionUsers pu INNER JOIN tsSecRulePermissions p ON p.PermissionName=pu.PermissionName", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            string sCompareType = "";
            // Codes 0 to 6 map to operator text. Any other code leaves the operator blank. For
            // example, ValueDesc "Amount", code 3 and value "100" give the translated "Amount"
            // followed by ">= 100".
            switch (oRecordset["CompareType"].lValue)
            {
              case 0:
                sCompareType = "=";
                break;
              case 1:
                sCompareType = ">";
                break;
              case 2:
                sCompareType = "<";
                break;
              case 3:
                sCompareType = ">=";
                break;
              case 4:
                sCompareType = "<=";
                break;
              case 5:
                sCompareType = "<>";
                break;
              case 6:
                sCompareType = "zw.";
                break;
            }
            sDivision = oRecordset["PermissionDesc"].sValue;
            sPermDesc = Dictionary.gsTranslate(oClientInfo, oRecordset["ValueDesc"].sValue) + " " + sCompareType + " " + oRecordset["CompareValue"].sValue;
            mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset["PermissionName"].sValue, sDivision, sPermDesc, oRecordset["DivisionNr"].lValue);
            oRecordset.MoveNext();
          }
          break;

        case "Record":
          sWhere = "UserName=" + DataTools.gsStr2Sql(sUser) + " AND UserType=" + lUserType;
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Datensatz");
          // Columns are later read by position as well as by name: index 0 is EntityID and index 1
          // is FieldName, following the order in this select list.
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "EntityID,FieldName,CheckPermissions,CheckDenyPermissions", "tsSecRecordPermissions", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            // Entity ID to entity name to ItemDescription to translated text. The result is the
            // display name for the row.
            sDivision = Entities.gsGetEntityName(oClientInfo, oRecordset[0].lValue);
            sDivision = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sDivision));
            sDivision = Dictionary.gsTranslate(oClientInfo, sDivision);
            sPermDesc = "";
            // The same PermissionDesc lookup serves both flags. If both are set, the text reads
            // "Berechtigung X, Verbot X" in translated form, with the comma added only when the
            // first part exists.
            if (oRecordset["CheckPermissions"].bValue)
            {
              string sDesc = DataMethods.gsGetDBValue(oClientInfo, "PermissionDesc", "tsEntityPermissions", "EntityID=" + oRecordset[0].lValue + " AND FieldName=" + DataTools.gsStr2Sql(oRecordset[1].sValue));
              sPermDesc = Dictionary.gsTranslate(oClientInfo, "Berechtigung") + " " + Dictionary.gsTranslate(oClientInfo, sDesc);
            }
            if (oRecordset["CheckDenyPermissions"].bValue)
            {
              if (sPermDesc.bIsNotNullOrEmpty())
                sPermDesc += ", ";

              string sDesc = DataMethods.gsGetDBValue(oClientInfo, "PermissionDesc", "tsEntityPermissions", "EntityID=" + oRecordset[0].lValue + " AND FieldName=" + DataTools.gsStr2Sql(oRecordset[1].sValue));
              sPermDesc += Dictionary.gsTranslate(oClientInfo, "Verbot") + " " + Dictionary.gsTranslate(oClientInfo, sDesc);
            }
            // A row with neither flag set yields empty text and is skipped. The permission name is
            // built as "EntityID_FieldName", for example "42_Owner", and DivisionNr is stored as
            // 0.
            if (sPermDesc.bIsNotNullOrEmpty())
              mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset[0].lValue + "_" + oRecordset[1].sValue, sDivision, sPermDesc,0);
            oRecordset.MoveNext();
          }
          break;

        case "RecordW":
          sWhere = "UserName=" + DataTools.gsStr2Sql(sUser) + " AND UserType=" + lUserType;
          sPermTypeDesc = Dictionary.gsTranslate(oClientInfo, "Datensatz schreiben");
          // Handles the write-permission table the same way the Record case handles the read
          // table, and produces the same name and text format.
          oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "EntityID,FieldName,CheckPermissions,CheckDenyPermissions", "tsSecRecordWritePermissions", sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
          while (!oRecordset.EOF)
          {
            sDivision = Entities.gsGetEntityName(oClientInfo, oRecordset[0].lValue);
            sDivision = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsEntities", "EntityName=" + DataTools.gsStr2Sql(sDivision));
            sDivision = Dictionary.gsTranslate(oClientInfo, sDivision);
            sPermDesc = "";
            if (oRecordset["CheckPermissions"].bValue)
            {
              string sDesc = DataMethods.gsGetDBValue(oClientInfo, "PermissionDesc", "tsEntityPermissions", "EntityID=" + oRecordset[0].lValue + " AND FieldName=" + DataTools.gsStr2Sql(oRecordset[1].sValue));
              sPermDesc = Dictionary.gsTranslate(oClientInfo, "Berechtigung") + " " + Dictionary.gsTranslate(oClientInfo, sDesc);
            }
            if (oRecordset["CheckDenyPermissions"].bValue)
            {
              if (sPermDesc.bIsNotNullOrEmpty())
                sPermDesc += ", ";

              string sDesc = DataMethods.gsGetDBValue(oClientInfo, "PermissionDesc", "tsEntityPermissions", "EntityID=" + oRecordset[0].lValue + " AND FieldName=" + DataTools.gsStr2Sql(oRecordset[1].sValue));
              sPermDesc += Dictionary.gsTranslate(oClientInfo, "Verbot") + " " + Dictionary.gsTranslate(oClientInfo, sDesc);
            }
            // As in Record, rows with neither the permit flag nor the deny flag produce no entry.
            if (sPermDesc.bIsNotNullOrEmpty())
              mAddEntry(oClientInfo, sPermission, sPermTypeDesc, sUser, lUserType, oRecordset[0].lValue + "_" + oRecordset[1].sValue, sDivision, sPermDesc,0);
            oRecordset.MoveNext();
          }
          break;
      }
    }

    /// <summary>
    /// Inserts one report row. The new EntryID comes from RecordID for sTable, and ReportingUser is
    /// set to the current user so that the next bOpenServerProcess removes it again. Text values
    /// are quoted with gsStr2Sql, while numeric values are placed into the SQL as they are.
    /// </summary>
    private void mAddEntry(ClientInfo oClientInfo, string sPermType, string sPermTypeDesc, string sUserName, int lUserType, string sPermissionName, string sPermissionDesc, string sPermissionValueDesc, int lDivisionNr)
    {
      string sSQL;
      int lEntryID = RecordID.glGetNextRecordID(oClientInfo, sTable);
      string sUserDesc;

      // Only type 0 is treated as a user. Any other type is looked up as a group by its initials
      // in tsUserGroups.
      if ( lUserType == 0 )
        sUserDesc = User.gsGetUserDesc(oClientInfo, sUserName);
      else
      {
        sUserDesc = DataMethods.gsGetDBValueCache(oClientInfo, "UserGroupDesc" , "tsUserGroups", "UserGroupInitials=" + DataTools.gsStr2Sql(sUserName));
        // Defaults to false when no group row is found, so an unknown group gets no inactive
        // marker.
        bool bInActive = DataMethods.gbGetDBValue(oClientInfo, "InActive" , "tsUserGroups", "UserGroupInitials=" + DataTools.gsStr2Sql(sUserName),false);

        // An inactive group keeps its description, with the translated word "Inaktiv" added in
        // parentheses.
        if (bInActive)
          sUserDesc += " (" + Dictionary.gsTranslate(oClientInfo, "Inaktiv") + ")";
      }


      // The column order here must match the value order below. The eleven columns are written in
      // one statement through glDBExecute.
      sSQL = "INSERT INTO " + sTable + "(EntryID,ReportingUser,PermType,PermTypeDesc,UserInitials,UserType,UserDesc,PermissionName,PermissionDesc,PermissionValueDesc,DivisionNr)" +
              " VALUES(" +
              lEntryID + ", " + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + ", " + DataTools.gsStr2Sql(sPermType) + ", " + DataTools.gsStr2Sql(sPermTypeDesc) + ", " + 
              DataTools.gsStr2Sql(sUserName) + ", " + lUserType + ", " + DataTools.gsStr2Sql(sUserDesc) + ", " + 
              DataTools.gsStr2Sql(sPermissionName) + ", " + DataTools.gsStr2Sql(sPermissionDesc) + ", " + DataTools.gsStr2Sql(sPermissionValueDesc) + ", " + lDivisionNr +
              ")";
      DataMethods2.glDBExecute(oClientInfo, sSQL);
    }


    /// <summary>
    /// Maps a stored right code to translated text: 0 standard, 1 granted, 2 denied, 3 read. Any
    /// other code, including a missing one read as another value, gives an empty string with no
    /// label.
    /// </summary>
    private string msPermDesc(ClientInfo oClientInfo, int lPermission)
    {
      switch (lPermission)
      { 
        case 0:
          return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Standard");

        case 1:
          return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Erteilt");

        case 2:
          return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Verboten");

        case 3:
          return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Lesen");

        default:
          return "";
      }
    }

  }
}
