/*
 * Reads and writes eBay attribute and item-specifics data for the current site. Stored XSL
 * stylesheets and per-category user item specifics live in database tables keyed by the site id,
 * and taxonomy aspects are fetched over HTTP with an OAuth bearer token. gsGetAttributeHTML wraps
 * category attribute sets in a SelectedAttributes XML block and transforms it with the site's
 * stored XSL. The user item-specifics methods load the stored ItemSpecifics XML, locate a
 * NameValueList through moFindNameValueList, edit its value nodes and write the whole document
 * back as a memo. Two helpers rewrite names and descriptions into forms usable in HTML.
 */
using System;
using System.Net;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	public class Attributes
	{

		/// <summary>
		/// Reads the XSL text stored under the setting "ebayAttributesXSL" followed by the site id,
		/// so site 77 reads the setting "ebayAttributesXSL77".
		/// </summary>
		internal static string msGetAttributesXSLFile(ClientInfo oClientInfo)
		{
			int lSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);
			return DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" + DataTools.gsStr2Sql("ebayAttributesXSL" + lSiteID), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Replaces the stored XSL for the current site by deleting any existing setting row and
		/// then inserting a new one. Returns true only when the insert reports exactly one affected
		/// row.
		/// </summary>
		internal static bool mbSetAttributesXSLFile(ClientInfo oClientInfo, string sFileContent)
		{
			string sSQL = "INSERT tsSettings(Setting,SettingValue)VALUES($01,$02)";
			int lSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);
			// $01 is substituted before $02, so a literal "$01" inside the file content is never
			// touched by the first replacement.
			sSQL = StringFunctions.Replace(sSQL, "$01", DataTools.gsStr2Sql("ebayAttributesXSL" + lSiteID), true);
			sSQL = StringFunctions.Replace(sSQL, "$02", DataTools.gsStr2Sql(sFileContent), true);
			// Deleting first keeps a single row per setting key, so msGetAttributesXSLFile finds
			// one value.
			DataMethods2.glDBDelete(oClientInfo, "tsSettings", "Setting=" + DataTools.gsStr2Sql("ebayAttributesXSL" + lSiteID), PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (DataMethods2.glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceData) == 1)
				return true;
			return false;
		}

		/// <summary>
		/// Returns the HTML produced by transforming the category's attribute XML with the site's
		/// XSL, or an empty string when no attribute set ids are found or any load step fails. When
		/// oValues carries properties, the values parsed from it are written inside each
		/// AttributeSet.
		/// </summary>
		public static string gsGetAttributeHTML(ClientInfo oClientInfo, string sCategoryID, bool bReturnPolicy, DynamicObject oValues)
		{
			string sResult = string.Empty;
			int[] alCatgegoryCSIds = null;
			string sCategoryCS = msGetAttributesCS(oClientInfo, sCategoryID, ref alCatgegoryCSIds, bReturnPolicy);
			// Without attribute set ids there is nothing to select, so the method returns before
			// the XSL is read.
			if (alCatgegoryCSIds == null || alCatgegoryCSIds.Length == 0)
				return string.Empty;
			string sXSL = msGetAttributesXSLFile(oClientInfo);
			string sValues = string.Empty;
			// The override block tells the stylesheet which form name to use and to show only item
			// specifics.
			sValues = "<API.XSL.Overrides>" + "<Use>" + "<Form name=\"frmAttributes\"/>" + "</Use>" + "<Show>" + "<ItemSpecificsOnly/>" + "</Show>" + "</API.XSL.Overrides>";
			// The ReturnPolicy variant marks the selected attributes with pageId="ReturnPolicy".
			if (bReturnPolicy == true)
				sValues = sValues + "<SelectedAttributes pageId=\"ReturnPolicy\">" + StringFunctions.vbCrLf();
			else
				sValues = sValues + "<SelectedAttributes>" + StringFunctions.vbCrLf();
			Collection colAttributeInfos = null;
			if ((oValues is object))
			{
				if (oValues.lPropertyCount > 0)
				{
					// Parsed once and reused for every attribute set below.
					colAttributeInfos = AttributeParser.moGetAttributeInfos(oClientInfo, oValues);
				}
			}
			foreach (int lID in alCatgegoryCSIds)
			{
				// One AttributeSet element per id, each tagged with the same category id; ids 10
				// and 20 give a block with two sets.
				sValues = sValues + "<AttributeSet id=\"" + lID + "\" categoryId=\"" + sCategoryID + "\">" + StringFunctions.vbCrLf();
				if ((colAttributeInfos is object) && colAttributeInfos.Count() > 0)
					sValues += AttributeParser.msGetAttributeXml(oClientInfo, colAttributeInfos, DataTypeFunctions.gsCStr(lID));
				sValues += "</AttributeSet>";
			}
			sValues = sValues + "</SelectedAttributes>" + StringFunctions.vbCrLf();

			// Inserts the selections directly after the <eBay> opening tag, so they become the
			// first children of that element.
			sCategoryCS = StringFunctions.Replace(sCategoryCS, "<eBay>", "<eBay>" + sValues);

			XmlDocument xDoc = new XmlDocument();
			// Each of the three load steps logs the parser reason and returns an empty string on
			// failure, so callers cannot tell a failure from a category without attributes.
			if (!xDoc.loadXML(sCategoryCS))
			{
				oClientInfo.LogSysEvent("Fehler beim Laden der Werte: " + xDoc.parseError.reason);
				return string.Empty;
			}

			XmlDocument xsDoc = new XmlDocument();
			if (!xsDoc.loadXML(sXSL))
			{
				oClientInfo.LogSysEvent("Fehler beim Laden der Werte: " + xsDoc.parseError.reason);
				return string.Empty;
			}

			XslTransform xslTrans = new XslTransform();
			if (!xslTrans.load(xsDoc))
			{
				oClientInfo.LogSysEvent("Fehler beim Laden der Werte: " + xslTrans.parseError.reason);
				return string.Empty;
			}

			sResult = xslTrans.transform(xDoc);
			return sResult;
		}

		public static string gsGetAttributeHTML(ClientInfo oClientInfo, string sCategoryID, bool bReturnPolicy)
		{
			return gsGetAttributeHTML(oClientInfo, sCategoryID, bReturnPolicy, null);
		}

		/// <summary>
		/// Returns an ItemSpecifics XML string for a category from the eBay taxonomy service, using
		/// the current site id as the category tree id. Without an access token the result is the
		/// empty element pair, and an error is added to oClientInfo.oErrors.
		/// </summary>
		public static string gsGetItemAspects(ClientInfo oClientInfo, string sCategoryID)
		{
			string sAccessToken = ToolFunctions.gsGetebayOAuthToken(oClientInfo);
			FastString fsResult = new FastString();
			if (sAccessToken.bIsNullOrEmpty())
			{
				fsResult.bAppend("<ItemSpecifics>");
				fsResult.bAppend("</ItemSpecifics>");
				oClientInfo.oErrors.bAdd("Ebay OAuth2 AccessToken konnte nicht erzeugt werden");
				return fsResult.sString;
			}

			var restClient = new System.Net.Http.HttpClient();
			restClient.DefaultRequestHeaders.Add("Authorization", "Bearer " + sAccessToken);
			TaxonomyService.Client taxonomyClient = new TaxonomyService.Client(restClient);
			int lSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);
			// The null check below covers a missing response, but this call is not wrapped, so
			// exceptions from the client reach the caller.
			TaxonomyService.AspectMetadata aspects = taxonomyClient.GetItemAspectsForCategory(sCategoryID, lSiteID.ToString());

			fsResult.bAppend("<ItemSpecifics>");
			if ((aspects is object))
			{
				foreach (TaxonomyService.Aspect oAspect in aspects.Aspects)
				{
                    // Aspects without usage information are skipped entirely.
                    if (oAspect.AspectConstraint.AspectUsage is object)
                    {
                        fsResult.bAppend("<NameValueList>");
                        fsResult.bAppend("<name>");
                        // Only ampersands are escaped, so "Size & Fit" becomes "Size &amp; Fit";
                        // other XML special characters pass through unchanged.
                        fsResult.bAppend(StringFunctions.Replace(oAspect.LocalizedAspectName, "&", "&amp;", true));
                        fsResult.bAppend("</name>");
                        fsResult.bAppend("<required>");
                        // Required aspects carry "*" in the required element; optional ones leave
                        // it empty.
                        if (oAspect.AspectConstraint.AspectRequired == true)
                        {
                            fsResult.bAppend("*");
                        }

                        fsResult.bAppend("</required>");
                        if (oAspect.AspectValues is object)
                        {
                            foreach (TaxonomyService.AspectValue value in oAspect.AspectValues)
                            {
                                fsResult.bAppend("<value>");
                                fsResult.bAppend(StringFunctions.Replace(value.LocalizedValue, "&", "&amp;", true));
                                fsResult.bAppend("</value>");
                            }
                        }

                        fsResult.bAppend("</NameValueList>");
                    }
                }
			}
			fsResult.bAppend("</ItemSpecifics>");
			return fsResult.sString;
		}

		/// <summary>
		/// Reads the stored ItemSpecifics XML for the current site and category. The add and remove
		/// methods treat an empty result as nothing stored.
		/// </summary>
		public static string gsGetUserItemSpecifics(ClientInfo oClientInfo, string sCategoryID)
		{
			return DataTypeFunctions.gsCStr(DataMethods.gsGetDBValue(oClientInfo, "ItemSpecifics", "tdEbayUserItemSpecifics", "SiteID = " + ToolFunctions.glGetCurrentSiteId(oClientInfo) + " AND CategoryID = " + sCategoryID.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData));
		}

		/// <summary>
		/// Adds a value to a category's user item specifics and saves the XML, returning true when
		/// saved. Names match exactly while values match ignoring case. Adding "red" to a list
		/// holding "Red" therefore changes nothing, but it still rewrites the memo and returns
		/// true.
		/// </summary>
		public static bool gbAddUserItemSpecific(ClientInfo oClientInfo, string sCategoryID, string sItemSpecificName, string sItemSpecificValue)
		{
			int lSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);
			XmlDocument xDoc = new XmlDocument();
			try
			{
				string sXML = gsGetUserItemSpecifics(oClientInfo, sCategoryID);
				// With existing XML, the named list is found or appended. Otherwise a new document
				// and a new table row are created.
				if (sXML.bIsNotNullOrEmpty())
				{
					if (xDoc.loadXML(sXML))
					{
						XmlNode xNameValueList;
						xNameValueList = moFindNameValueList(xDoc, sItemSpecificName);
						if ((xNameValueList is null))
						{
							xNameValueList = xDoc.createElement("NameValueList");
							XmlNode xName;
							xName = xDoc.createElement("name");
							xName.text = sItemSpecificName;
							xNameValueList.appendChild(xName);
							xDoc.documentElement.appendChild(xNameValueList);
						}
						bool bFoundValue = false;
						XmlNode xItemSpecificValue;
						foreach (XmlNode xValue in xNameValueList.selectNodes("value"))
						{
							if (xValue.text.ToLower() == sItemSpecificValue.ToLower())
							{
								bFoundValue = true;
								xItemSpecificValue = xValue;
								break;
							}
						}
						if (!bFoundValue)
						{
							xItemSpecificValue = xDoc.createElement("value");
							xItemSpecificValue.text = sItemSpecificValue;
							xNameValueList.appendChild(xItemSpecificValue);
						}
					}
				}
				else
				{
					// The row is inserted with only SiteID and CategoryID, so the memo update
					// below has a row to write into.
					if (xDoc.loadXML("<ItemSpecifics></ItemSpecifics>"))
					{
						XmlNode xNewList = xDoc.createElement("NameValueList");
						XmlNode xNewName = xDoc.createElement("name");
						xNewName.text = sItemSpecificName;
						xNewList.appendChild(xNewName);
						XmlNode xNewValue = xDoc.createElement("value");
						xNewValue.text = sItemSpecificValue;
						xNewList.appendChild(xNewValue);
						xDoc.documentElement.appendChild(xNewList);
						// Eintrag anlegen
						DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdEbayUserItemSpecifics(SiteID, CategoryID) VALUES (" + lSiteID + ", " + sCategoryID.gs2Sql() + ")");
					}
				}

				// Saving happens only when the document has text content; a newly built list
				// always holds its name and value text.
				if (xDoc.text.bIsNotNullOrEmpty())
				{
					// The whole document replaces the stored memo, not only the changed list.
					DataMethods2.gbUpdateMemo(oClientInfo, "tdEbayUserItemSpecifics", "ItemSpecifics", xDoc.xml, "SiteID = " + lSiteID + " AND CategoryID = " + sCategoryID.gs2Sql());
					return true;
				}
			}
			catch (Exception ex)
			{
				// Any exception is recorded as an error message, and the method returns false.
				oClientInfo.oErrors.bAdd(ex.Message);
			}
			return false;
		}

		/// <summary>
		/// Removes one value, matched ignoring case, from the named list and saves the XML. Returns
		/// false with a translated error when the list or value is absent. Returns false without a
		/// message when no XML is stored or it fails to load.
		/// </summary>
		public static bool gbRemoveUserItemSpecific(ClientInfo oClientInfo, string sCategoryID, string sItemSpecificName, string sItemSpecificValue)
		{
			int lSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);
			XmlDocument xDoc = new XmlDocument();
			try
			{
				string sXML = gsGetUserItemSpecifics(oClientInfo, sCategoryID);
				if (sXML.bIsNotNullOrEmpty())
				{
					if (xDoc.loadXML(sXML))
					{
						XmlNode xNameValueList = moFindNameValueList(xDoc, sItemSpecificName);
						if ((xNameValueList is null))
						{
							oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Kein benutzerdefinierter Wert!"));
							return false;
						}
						bool bFoundValue = false;
						foreach (XmlNode xValue in xNameValueList.selectNodes("value"))
						{
							if (xValue.text.ToLower() == sItemSpecificValue.ToLower())
							{
								bFoundValue = true;
								// Breaking right after the removal means only the first matching
								// value is removed.
								xNameValueList.removeChild(xValue);
								break;
							}
						}
						if (bFoundValue)
						{
							// A NameValueList emptied of values stays in the document with its
							// name.
							DataMethods2.gbUpdateMemo(oClientInfo, "tdEbayUserItemSpecifics", "ItemSpecifics", xDoc.xml, "SiteID = " + lSiteID + " AND CategoryID = " + sCategoryID.gs2Sql());
							return true;
						}
						else
						{
							oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Kein benutzerdefinierter Wert!"));
						}
					}
				}
			}
			catch (Exception ex)
			{
				oClientInfo.oErrors.bAdd(ex.Message);
			}
			return false;
		}

		/// <summary>
		/// Removes spaces and spells out listed characters as words, so "Size (cm)" becomes
		/// "SizeBRACKETOPENcmBRACKETCLOSE". Only uppercase umlauts are replaced, and characters not
		/// listed, such as dots, are kept.
		/// </summary>
		public static string gsGetHTMLSpecificName(string sItemSpecificName)
		{
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, " ", "");
			// The replacements insert only uppercase letters, so no later step rewrites the text
			// added by an earlier one.
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "&", "AND");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "-", "MINUS");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "Ü", "UE");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "Ö", "OE");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "Ä", "AE");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "+", "PLUS");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, ":", "DOUBLEP");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "_", "UNDERSCORE");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "$", "DOLLAR");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "%", "PROCENT");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "(", "BRACKETOPEN");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, ")", "BRACKETCLOSE");
			sItemSpecificName = StringFunctions.Replace(sItemSpecificName, "/", "SLASH");
			return sItemSpecificName;
		}

		/// <summary>
		/// Encodes ampersands as the numeric reference &amp;#038;, so an existing "&amp;amp;"
		/// becomes "&amp;#038;amp;".
		/// </summary>
		public static string gsGetHTMLSpecificDesc(string sItemSpecificDesc)
		{
			sItemSpecificDesc = StringFunctions.Replace(sItemSpecificDesc, "&", "&#038;");
			return sItemSpecificDesc;
		}
        /// <summary>
        /// Returns the first NameValueList under the root whose name child equals the given name
        /// exactly, case included, or null when none matches.
        /// </summary>
        private static XmlNode moFindNameValueList(XmlDocument xDoc, string sItemSpecificName)
        {
            foreach (XmlNode xList in xDoc.documentElement.selectNodes("NameValueList"))
            {
                foreach (XmlNode xName in xList.selectNodes("name"))
                {
                    if (xName.text == sItemSpecificName)
                        return xList;
                }
            }
            return null;
        }

        private static string msGetAttributesCS(ClientInfo oClientInfo, string sCategoryID, ref int[] alCatgegoryCSIds, bool bReturnPolicy)
        {
            return string.Empty;
        }
    }
}
