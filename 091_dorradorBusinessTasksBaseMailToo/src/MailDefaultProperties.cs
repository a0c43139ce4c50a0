/*
 * Keeps per-owner mail default settings as name/value rows in tdMailDefaultProperties. An instance
 * loads one owner's rows into oDyn when it is built, and bSet and bDelete write to the table, then
 * copy successful changes into oDyn. oDyn therefore holds what was loaded plus edits made through
 * this instance. Static methods read or upsert single values without that cache. The CSS builders
 * join the edit style, font family and font size into one style string, from either the cache or
 * the 'ALL' rows.
 */
using dorrador.Sys.Data;
using System;

namespace dorrador.BusinessTasks.Base.MailTools
{
  public  class MailDefaultProperties
  {
    ClientInfo moClientInfo;
    /// <summary>
    /// Gets UserID once in the constructor and is reused by every later call, which adds
    /// PropertyName and PropertyValue to it, so msClause always targets this owner's row.
    /// </summary>
    QueryParams moParams;
    string msClause;

    public Sys.Tools.DynamicObject oDyn = new Sys.Tools.DynamicObject();

    /// <summary>
    /// Without an owner, the current user's properties are loaded.
    /// </summary>
    public MailDefaultProperties(ClientInfo oClientInfo) : this(oClientInfo, oClientInfo.oClientProperties.sCurrentUser)
    {
    }
    public MailDefaultProperties(ClientInfo oClientInfo, string sOwner)
    {
      moParams = new QueryParams("UserID", sOwner);
      msClause = "PropertyName=@PropertyName AND UserID=@UserID";
      moClientInfo = oClientInfo;
      FastRecordset frst = Sys.Data.DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "PropertyName,PropertyValue", "tdMailDefaultProperties", "UserID=@UserID", moParams);
      while (!frst.EOF)
      {
        oDyn.set_Prop(frst[0].sValue, frst[1].sValue);
        frst.MoveNext();
      }
    }

    public bool bSet(string sPropertyName, string sPropertyValue)
    {
      moParams.AddParamString("PropertyName", sPropertyName);
      // A null or empty value means delete: the row and the cached entry are removed, and true is
      // returned whether or not a row existed.
      if (string.IsNullOrEmpty(sPropertyValue))
      {
        Sys.Data.DataMethods2.glDBDeletePQ(moClientInfo, "tdMailDefaultProperties", msClause, moParams);
        if (oDyn.bPropExists(sPropertyName)) oDyn.gbRemoveProperty(sPropertyName);
        return true;
      }
      else
      {
        moParams.AddParamString("PropertyValue", sPropertyValue);
        // Update or insert is chosen from oDyn, not from the table, so the choice reflects only
        // rows loaded at construction or set through this instance.
        if (oDyn.bPropExists(sPropertyName))
        {
          // Counts as success only when exactly one row changed, and only then is the cache
          // updated.
          bool bUpdated = (Sys.Data.DataMethods2.glDBUpdatePQ(moClientInfo, "tdMailDefaultProperties", "PropertyValue=@PropertyValue", msClause, moParams) == 1);
          if (bUpdated) oDyn.set_Prop(sPropertyName, sPropertyValue);
          return bUpdated;
        }
        else
        {
          string sSql = "INSERT tdMailDefaultProperties (UserID,PropertyName,PropertyValue) VALUES (@UserID,@PropertyName,@PropertyValue)";
          // The cache takes the new value only when the insert reports one affected row.
          if (Sys.Data.DataMethods2.glDBExecutePQ(moClientInfo, sSql, moParams) == 1)
            oDyn.set_Prop(sPropertyName, sPropertyValue);
          return true;
        }
      }
    }
    /// <summary>
    /// Only properties present in oDyn are deleted. When the delete affects at least one row, the
    /// result is whether removing the property from oDyn succeeded; otherwise it is false.
    /// </summary>
    public bool bDelete(string sPropertyName)
    {
      if (oDyn.bPropExists(sPropertyName))
      {
        moParams.AddParamString("PropertyName", sPropertyName);
        if (Sys.Data.DataMethods2.glDBDeletePQ(moClientInfo, "tdMailDefaultProperties", msClause, moParams) != 0)
          return oDyn.gbRemoveProperty(sPropertyName);
      }
      return false;
    }

    /// <summary>
    /// Upsert without a cache: an empty user falls back to the current user, an empty value deletes
    /// the row, and otherwise an update runs first with an insert if it changed zero rows. Any
    /// exception is logged and gives false.
    /// </summary>
    public static bool gbUpdateMailDefaultProperties(ClientInfo oClientInfo, string sUser, string sPropertyName, string sPropertyValue)
    {
      try
      {
        if (String.IsNullOrEmpty(sUser)) sUser = oClientInfo.oClientProperties.sCurrentUser;
        string msClause = "UserID=@UserID AND PropertyName=@PropertyName";
        QueryParams moParams = new QueryParams("PropertyName", sPropertyName);
        moParams.AddParamString("UserID", sUser);
        
        if (String.IsNullOrEmpty(sPropertyValue))
          Sys.Data.DataMethods2.glDBDeletePQ(oClientInfo, "tdMailDefaultProperties", msClause, moParams);
        else
        {
          moParams.AddParamString("PropertyValue", sPropertyValue);
          if (Sys.Data.DataMethods2.glDBUpdatePQ(oClientInfo, "tdMailDefaultProperties", "PropertyValue=@PropertyValue", msClause, moParams) == 0)
          {
            string msSql = "INSERT INTO tdMailDefaultProperties(UserID,PropertyName,PropertyValue) VALUES (@UserID,@PropertyName,@PropertyValue)";
            Sys.Data.DataMethods2.glDBExecutePQ(oClientInfo, msSql, moParams);
          }
        }
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent(e.ToString(), Sys.Tools.wfEnumEventLogEntryTypes.Error);
        return false;
      }
      return true;
    }

    public static string gsGetMailDefaultProperty(ClientInfo oClientInfo, string sUser, string sPropertyName)
    {
      // The clause is built by concatenating each argument after gs2Sql rather than passing query
      // parameters.
      string sClause = "PropertyName="+sPropertyName.gs2Sql()+" AND UserID="+sUser.gs2Sql();
      return Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", sClause, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    }

    public static int glGetMailDefaultProperty(ClientInfo oClientInfo, string sUser, string sPropertyName)
    {
      string sClause = "PropertyName=" + sPropertyName.gs2Sql() + " AND UserID=" + sUser.gs2Sql();
      return Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", sClause, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    }
    /// <summary>
    /// Same lookup as the overload above, with the owner taken from the current user.
    /// </summary>
    public static string gsGetMailDefaultProperty(ClientInfo oClientInfo, string sPropertyName)
    {
      string sClause = "PropertyName=" + sPropertyName.gs2Sql() + " AND UserID=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();
      return Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", sClause, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    }

    /// <summary>
    /// Example: DefaultEditStyle "color:red;" and font family "Arial" give "color:red;;font-family:
    /// Arial;", which Replace turns into "color:red;font-family: Arial;". With no DefaultEditStyle
    /// the result starts with ";". A property that exists with an empty value is still appended.
    /// </summary>
    public string gsGetDefaultEditStyleCSS()
    {
      string sStyle=string.Empty;
      if (oDyn.bPropExists("DefaultEditStyle"))
        sStyle = oDyn.get_sProp("DefaultEditStyle", "");
      if (oDyn.bPropExists("DefaultEditStyleFontFamily"))
         sStyle += ";font-family: " + oDyn.get_sProp("DefaultEditStyleFontFamily", "") + ";";
      if (oDyn.bPropExists("DefaultEditStyleFontSize"))
        sStyle += ";font-size: " + oDyn.get_sProp("DefaultEditStyleFontSize", "") + ";";
      return sStyle.Replace(";;",";");
    }
    /// <summary>
    /// Reads only rows whose UserID is 'ALL'. Unlike the instance method, empty values are skipped,
    /// and with no rows the result is an empty string.
    /// </summary>
    public static string gsGetDefaultEditStyleCSS(ClientInfo oClientInfo)
    {
      string ssRet = string.Empty;
      FastRecordset frst = DataMethods.gfrsGetFastRecordset(oClientInfo, "PropertyName,PropertyValue", "tdMailDefaultProperties", "UserID='ALL' AND PropertyName IN ('DefaultEditStyle','DefaultEditStyleFontFamily','DefaultEditStyleFontSize')");
      if (!frst.EOF)
      {
        string sStyle = string.Empty;
        string sFont = string.Empty;
        string sSize = string.Empty;
        while (!frst.EOF)
        {
          // If more than one row has the same name, the last one read wins.
          if (frst[0].sValue == "DefaultEditStyle") sStyle = frst[1].sValue;
          if (frst[0].sValue == "DefaultEditStyleFontFamily") sFont = frst[1].sValue;
          if (frst[0].sValue == "DefaultEditStyleFontSize") sSize = frst[1].sValue;
          frst.MoveNext();
        }
        if (!string.IsNullOrEmpty(sStyle)) ssRet = sStyle;
        if (!string.IsNullOrEmpty(sFont)) ssRet = ssRet + ";font-family: " + sFont + ";";
        if (!string.IsNullOrEmpty(sSize)) ssRet = ssRet + ";font-size: " + sSize + ";";
        if (!string.IsNullOrEmpty(ssRet)) ssRet = ssRet.Replace(";;", ";");
      }
      return ssRet;
    }
  }
}
