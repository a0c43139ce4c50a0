/*
 * Serves OData collection requests from pluggable data sources. goCreateEDM checks the caller
 * against tdAPIConnections and loads that connection's settings for the subclass's data type. It
 * then asks the subclass, through goGetRecordset, for a Recordset shaped by $skip, $top, $orderby
 * and $filter. Each row becomes an EdmEntityObject, and a full page gets a next link.
 * gsCreatePagedSQL and goParseODataFilter help subclasses build their SQL. The ClientInfo fetched
 * per request is logged off in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Web.Http;
using System.Web.Http.Tracing;
using System.Web.Http.Validation;
using Microsoft.Data.Edm;
using System.Web.Http.OData;
using System.Web.Http.OData.Extensions;
using System.Web.Http.OData.Query;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using System.Data.SqlClient;
using System.Net.Http.Headers;
using Microsoft.Data.Edm.Library;
using System.Web;
using System.Security.Principal;
using System.Text.RegularExpressions;
using System.Web.Http.ValueProviders;
using System.Web.Http.ValueProviders.Providers;
using System.Web.Http.OData.Routing;
using System.CodeDom;
using dorrador.Sys.Tools;
using System.Diagnostics;


namespace dorrador.BusinessTasks.Base.RestApi
{
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
	/// <summary>
	/// Base for each data set the API exposes. Subclasses supply the summary, the config data type
	/// and the rows, and the name properties are filled in by the code that registers the instance.
	/// </summary>
	public abstract class IDataAccess
	{

		/// <summary>
		/// Page size. gsCreatePagedSQL returns at most this many rows unless $top asks for fewer,
		/// and goCreateEDM adds a next link once a page reaches this count.
		/// </summary>
		public const int lRowsPerPage = 5000;
		public bool bPagingEnabled { get; set; } = true;


		#region " Eigenschaften "

		private string _sConfigDataType = "";
		public string sConfigDataType
		{
			get { return _sConfigDataType; }
			set { _sConfigDataType = value; }
		}

		private string _sTypeName = "";
		public string sTypeName
		{
			get { return _sTypeName; }
			set { _sTypeName = value; }
		}

		private string _sControllerName = "";
		public string sControllerName
		{
			get { return _sControllerName; }
			set { _sControllerName = value; }
		}

		private string _sControllerNamespace = "";
		public string sControllerNamespace
		{
			get { return _sControllerNamespace; }
			set { _sControllerNamespace = value; }
		}

		private string _sControllerComponent = "";
		public string sControllerComponent
		{
			get { return _sControllerComponent; }
			set { _sControllerComponent = value; }
		}

		#endregion
		public abstract string gsGetSummary();

		public abstract DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType();

		/// <summary>
		/// A non-empty sConfigDataType overrides the enum name. goCreateEDM matches the result
		/// against DataTypeDesc when it loads the connection settings.
		/// </summary>
		public string gsGetConfigDataType()
		{
			if (sConfigDataType.Length > 0) return sConfigDataType;
			else return goGetConfigDataType().ToString();
		}

		/// <summary>
		/// oConnectionConfig is null when the connection has no settings row for this data type, so
		/// subclasses must handle that case.
		/// </summary>
		public Recordset goGetRecordset(ClientInfo oClientInfo, Sys.Tools.DynamicObject oConnectionConfig, QueryParams oQueryParams)
		{
			return oGetRecordset(oClientInfo, oConnectionConfig, oQueryParams);
		}
		protected abstract Recordset oGetRecordset(ClientInfo oClientInfo, Sys.Tools.DynamicObject oConnectionConfig, QueryParams oQueryParams);

		public string gsCreatePagedSQL(string sColumns, string sFrom, string sClause, string sGroup, string sOrderBy, QueryParams oQueryParams)
		{
			int lFrom = oQueryParams.lSkip+1;
			int lTo = 0;
			if (oQueryParams.lTop>0 && oQueryParams.lTop<lRowsPerPage) lTo = oQueryParams.lSkip + oQueryParams.lTop ;
			else lTo = oQueryParams.lSkip + lRowsPerPage;

			// ROW_NUMBER requires an ORDER BY, so an empty sort uses (SELECT NULL), which leaves
			// the row order arbitrary.
			if(sOrderBy =="")
			{
				sOrderBy = "(SELECT NULL)";
			}
			string sSql = $"DECLARE @RowsFrom INT = " + lFrom.ToString() +", @RowsTo INT = " + lTo.ToString()+ " "+StringFunctions.vbCrLf()+
				" SELECT " + DataTypeFunctions.gsCStr(BasicFunctions.IIf(oQueryParams.lTop >= 0, "TOP " + oQueryParams.lTop.ToString() + " ", "")) + " * " + StringFunctions.vbCrLf() +
				" FROM ( " + StringFunctions.vbCrLf() +
				" SELECT " + sColumns + ", " + StringFunctions.vbCrLf() +
				" ROW_NUMBER() OVER (ORDER BY " + sOrderBy + ") AS RowNum "+ StringFunctions.vbCrLf() +
				" FROM " + sFrom + StringFunctions.vbCrLf()+BasicFunctions.IIf(	sClause.Length>0, " WHERE "+sClause,"")+ StringFunctions.vbCrLf()+
				BasicFunctions.IIf(sGroup.Length>0, " GROUP BY "+ sGroup, "")+ StringFunctions.vbCrLf()+
				" ) AS pagingTable " + StringFunctions.vbCrLf() +
				" WHERE pagingTable.RowNum BETWEEN @RowsFrom "+StringFunctions.vbCrLf()+
				" AND @RowsTo ";
			return sSql; 
		}

		/// <summary>
		/// Returns null when the caller does not pass the checks below, or when an exception
		/// reaches the outer catch, which logs it.
		/// </summary>
		public EdmEntityObjectCollection goCreateEDM(HttpRequestMessage oRequest, ITraceWriter oTraceWriter, string sApp)
		{

			EdmEntityObjectCollection colEntityCollection = null;

			try
			{

				GenericPrincipal oPrincipal = null;

				// The HTTP context user is preferred, and the thread principal covers calls
				// without a context. A principal of any other type makes the cast throw into the
				// outer catch.
				if (HttpContext.Current != null) oPrincipal = (GenericPrincipal)HttpContext.Current.User;
				if (oPrincipal == null) oPrincipal = (GenericPrincipal)System.Threading.Thread.CurrentPrincipal;
				if (oPrincipal != null)
				{

					if (oPrincipal.Identity is BasicAuthenticationIdentity)
					{
						BasicAuthenticationIdentity oIdentity = (BasicAuthenticationIdentity)oPrincipal.Identity;

						string sClientID = oIdentity.sClientID;

						if (sClientID.Length > 0)
						{

                            ClientInfo oClient = dorrador.Sys.Data.ClientLogin.goGetClientInfo(sClientID,sApp);
							try
							{
							string sPwdHash = UserPwd.gsGetPWDHash(oClient, oIdentity.Name, oIdentity.sPassword);

							int lApiConnectionID = 0;
                            Recordset rs = DataMethods.grsGetDBRecordset(oClient, "APIConnectionID,PasswordHash,ErrCount,ErrDate",
								"tdAPIConnections", "InActive=0 AND Loginname=" + DataTools.gsStr2Sql(oIdentity.Name),
								"", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
							if (!rs.EOF)
							{
								lApiConnectionID = rs["APIConnectionID"].lValue;
								int lErrCount = rs["ErrCount"].lValue;
								// From the third failure on, logins are refused for (ErrCount-2)*5
								// minutes after ErrDate; for example, ErrCount 4 blocks for 10
								// minutes. A refused login is turned away even with the right
								// password, and it does not raise the count.
								if (lErrCount > 2)
								{
									DateTime dtNext = rs["ErrDate"].dtValue.AddMinutes((lErrCount - 2) * 5);
									if (dtNext> DateTime.Now)
									{
										lApiConnectionID = 0;
									}
								}
								if (lApiConnectionID != 0)
								{
									// The hash of the supplied name and password must equal the
									// stored PasswordHash, which LoginMethods.gbCreatePwdHash
									// writes with the same function. A mismatch increments
									// ErrCount and stamps ErrDate, and success resets the count.
									if (sPwdHash != rs["PasswordHash"].sValue)
									{
										lErrCount++;
										DataMethods2.glDBUpdate(oClient, "tdAPIConnections", "ErrCount=" + lErrCount.ToString() 
											+ ", ErrDate=" + DateTime.Now.gs2Sql(true), "APIConnectionID=" + lApiConnectionID.ToString());
										lApiConnectionID = 0;
									}
								}
								if (lApiConnectionID != 0)
								{
									DataMethods2.glDBUpdate(oClient, "tdAPIConnections", "ErrCount=0", "APIConnectionID=" + lApiConnectionID.ToString());
								}
							}
							if( lApiConnectionID>0 )
							{

								var uri = oRequest.ODataProperties().Path;
								var type = uri.EdmType;
								// The OData path must address an entity collection; anything else
								// throws into the outer catch.
								var entityType = (type as IEdmCollectionType).ElementType.AsEntity();

								var ctx = new ODataQueryContext(oRequest.ODataProperties().Model, type);
								var options = new ODataQueryOptions(ctx, oRequest);

								colEntityCollection = new EdmEntityObjectCollection(new EdmCollectionTypeReference(type as IEdmCollectionType, false));

								int lSkip = 0;
								int lTop = -1;
								string sOrderBy = "";
								string sFilter = "";
								
								try
								{

									EdmEntityObject oEdmEntityObject = new EdmEntityObject(entityType);

									if (options.Skip != null) lSkip = options.Skip.Value;
									if (options.Top != null) lTop = options.Top.Value;
									if (options.OrderBy != null) sOrderBy = options.OrderBy.RawValue;
									if (options.Filter != null) sFilter = options.Filter.RawValue;

									// This text is appended directly after c.APIConnectionID, so a
									// non-empty value must start with a comma.
									string sAddFields = GeneralProperties.gsGetGeneralProperty(oClient, "BaseRestApi_DataAccess_CreateEDM_ConnSettings_AddFields");

									Sys.Tools.DynamicObject oConnectionConfig = new Sys.Tools.DynamicObject();
									Recordset rsConn;
									rsConn = DataMethods.grsGetDBRecordset(oClient, "c.Owner,c.DivisionID,Active,Value1,Value2,Value3,c.APIConnectionID" + sAddFields,
										"tdAPIConnections c INNER JOIN tdAPIConnectionSettings cs ON c.APIConnectionID=cs.APIConnectionID",
										"DataTypeDesc=" + DataTools.gsStr2Sql(gsGetConfigDataType())
										+ " AND c.APIConnectionID=" + lApiConnectionID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
									// With no settings row the config stays null;
									// SmartReportDataClass then returns no rows.
									if (rsConn.EOF) oConnectionConfig = null;
									else DynamicObjectTools.gbInit(oConnectionConfig, rsConn);

									QueryParams oQueryParams = new QueryParams();
									oQueryParams.bHeaderOnly = false;
									oQueryParams.lSkip = lSkip;
									oQueryParams.lTop = lTop;
									oQueryParams.sOrderBy = sOrderBy;
									oQueryParams.sFilter = sFilter;

									Recordset rs2 = goGetRecordset(oClient, oConnectionConfig, oQueryParams);

									if (rs2 != null)
									{

										// Optional pause per row, in milliseconds, from a general
										// property; the default 0 means no delay.
										int lAPIClientSleepDurationMs = GeneralProperties.glGetGeneralProperty(oClient, "idcAPISleepDurationMs", 0);

										Stopwatch oWatch = new Stopwatch();
										oWatch.Start();

										while (!rs2.EOF)
										{

											oEdmEntityObject = new EdmEntityObject(entityType);

											foreach (Field fld in rs2.Fields)
											{
												// RowNum comes from gsCreatePagedSQL, and columns
												// prefixed Hidden are kept out of the entity.
												if (fld.Name == "RowNum") continue;
												if( fld.Name.StartsWith("Hidden") ) 
												{
													continue;
												}
												switch (fld.Type)
												{
													case DataTypeFunctions.wfEnumDataTypes.wfTypeDouble:
														oEdmEntityObject.TrySetPropertyValue(fld.Name, DataTypeFunctions.gdCDbl(fld.Value));
														break;
													case DataTypeFunctions.wfEnumDataTypes.wfInteger:
														oEdmEntityObject.TrySetPropertyValue(fld.Name, DataTypeFunctions.glCInt(fld.Value));
														break;
													case DataTypeFunctions.wfEnumDataTypes.wfDate:
														oEdmEntityObject.TrySetPropertyValue(fld.Name, DataTypeFunctions.gdtCDate(fld.Value));
														break;
													case DataTypeFunctions.wfEnumDataTypes.wfTime:
														// Time fields are parsed from their text and sent as
														// a time-of-day string; text that does not parse
														// yields 00:00:00.
														DateTime dDateOut;
														dDateOut = default(DateTime);
														DateTime.TryParse(fld.sValue, out dDateOut);
														oEdmEntityObject.TrySetPropertyValue(fld.Name, dDateOut.TimeOfDay.ToString());
														break;												
													default:
														oEdmEntityObject.TrySetPropertyValue(fld.Name, DataTypeFunctions.gsCStr(fld.Value));
														break;
												}
											}


											colEntityCollection.Add(oEdmEntityObject);

											if( lAPIClientSleepDurationMs>0)
												Thread.Sleep(lAPIClientSleepDurationMs);

											rs2.MoveNext();
										}

									}
									else BasicFunctions.LogSysEvent("API", "IDataAccess goCreateEDM", "RS is nothing");

								}
								catch (Exception ex)
								{
                                        // Rethrown so the outer catch also logs the error and
                                        // returns null; the finally block still logs the client
                                        // off.
                                        oClient.LogSysEvent("IDataAccess: "+ex.Message);
									throw;
								}

								// A full page means more rows may exist, so with lSkip 0 the link
								// ends in ?$skip=5000. The link carries only $skip, not the
								// request's other options. Shorter pages report their own row
								// count as TotalCount.
								if (bPagingEnabled && colEntityCollection.Count >= lRowsPerPage)
								{
									Match oUri = Regex.Match(oRequest.RequestUri.AbsoluteUri, @"^[^?]+");
									if (oUri.Success)
									{
										String sAbsoluteUri = oUri.Value;

										if (!sAbsoluteUri.EndsWith("/")) sAbsoluteUri = sAbsoluteUri + "/";
										oRequest.ODataProperties().NextLink = new Uri(sAbsoluteUri + "?$skip=" + (lSkip + lRowsPerPage).ToString());
									}
								}
								else oRequest.ODataProperties().TotalCount = colEntityCollection.Count;

							}
							else BasicFunctions.LogSysEvent("API", "No valid connection found", "");
							}
							finally
							{
								// Runs after every path through the login checks, including
								// refused logins.
								if( oClient != null)
									ClientLogin.gbLogoff(oClient);
							}
						}
					}
					else BasicFunctions.LogSysEvent("API", "IDataAccess goCreateEDM Identity ist nicht BasicAuthenticationIdentity", "");
				}
				else BasicFunctions.LogSysEvent("API", "IDataAccess goCreateEDM Credintials ist nicht GenericPrincipal", "");

			}
			catch (Exception ex)
			{
				// Best-effort context for the log entry; any failure while gathering it leaves the
				// text empty.
				string sClientInfo = "";

				try
				{
					GenericPrincipal oPrincipal = null;

					if (HttpContext.Current != null) oPrincipal = (GenericPrincipal)HttpContext.Current.User;
					if (oPrincipal == null) oPrincipal = (GenericPrincipal)System.Threading.Thread.CurrentPrincipal;

					BasicAuthenticationIdentity oIdentity = (BasicAuthenticationIdentity)oPrincipal.Identity;

					string sClientID = oIdentity.sClientID;
					ClientInfo oClientInfo = dorrador.Sys.Data.ClientLogin.goGetClientInfo(sClientID, sApp);

					sClientInfo = "Info:" + Environment.NewLine;
					sClientInfo = sClientInfo + "User: " + oClientInfo.oClientProperties.sCurrentUser + Environment.NewLine;
					sClientInfo = sClientInfo + "AppName: " + oClientInfo.sAppName + Environment.NewLine;
					sClientInfo = sClientInfo + "Database: " + oClientInfo.oClientProperties.get_sCurrentDatabase(false) + Environment.NewLine + Environment.NewLine;

				}
				catch (Exception) { }

                BasicFunctions.LogSysEvent("API", "IDataAccess goCreateEDM", sClientInfo + ex.Message);

				return null;
			}

			return colEntityCollection;
		}

		public virtual string gsGetFieldSummary(string sFieldName)
		{
			return "";
		}

		/// <summary>
		/// Extracts comparisons of the form field op value, where value is an integer or a
		/// single-quoted string; anything else in the filter is ignored. For Kunde eq 'A1' and Nr
		/// gt 5 it yields (Kunde, eq, 'A1') and (Nr, gt, 5), keeping the quotes. A null or empty
		/// filter gives an empty list.
		/// </summary>
		public List<(string Feld, string Operator, string Wert)> goParseODataFilter(string sFilter)
		{
			var oFilters = new List<(string Feld, string Operator, string Wert)>();

			if (string.IsNullOrEmpty(sFilter))
			{
				return oFilters;
			}

			var regex = @"([\w.]+)\s+(eq|ne|gt|ge|lt|le)\s+((\d+)|('[^']*'))";
			MatchCollection aMatches = Regex.Matches(sFilter, regex);

			foreach (Match oMatch in aMatches)
			{
				if (oMatch.Success)
				{
					string sFeld = oMatch.Groups[1].Value;
					string sOperator = oMatch.Groups[2].Value;
					string sWert = oMatch.Groups[3].Value;

					oFilters.Add((sFeld, sOperator, sWert));
				}
			}
			return oFilters;
		}
	}
}
