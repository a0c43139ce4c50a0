/*
 * Turns posted form fields into eBay attribute data. The form fields are either a typed
 * AttributeSetType for the API or an XML fragment. goGetAttributeValues keeps only the relevant
 * request keys. moGetAttributeInfos then decodes each key name into an AttributeInfo, and groups
 * infos that share an attribute id into a nested Collection. goGetAttributeSet and
 * msGetAttributeXml walk that collection, treating a plain AttributeInfo and a group differently.
 * The moExtract helpers build the API value objects for one attribute.
 */
using System;
using System.Collections.Specialized;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	/// <summary>
	/// Summary description for AttributeParser.
	/// </summary>
	public class AttributeParser
	{
		/// <summary>
		/// Key-name pieces matched by moGetAttributeInfos. A key is "attr", optionally "_d" (date
		/// part) or "_t" (text), then "&lt;csid&gt;_&lt;attributeId&gt;", and for dates a trailing
		/// type suffix.
		/// </summary>
		const string sATTR = "attr";
		const string sATTR_D = "attr_d";
		const string sATTR_T = "attr_t";
		const string sUS = "_";
		const string sUSC = "_c";
		const string sUSD = "_d";
		const string sUSM = "_m";
		const string sUST = "_t";
		const string sUSY = "_y";
		const string sSEP = ",";
		const string sSEPS = ",";

		/// <summary>
		/// Copies into a DynamicObject every request pair whose key starts with "attr", plus the
		/// three control keys "vcsid", "aus_form_changed" and "ButtonLoad", by exact name. All
		/// other keys are dropped. On an empty collection it returns an empty object.
		/// </summary>
		public static DynamicObject goGetAttributeValues(NameValueCollection oParams)
		{
			DynamicObject oValues = new DynamicObject();
			string sName = string.Empty;

			for (int i = 0; i <= oParams.AllKeys.Length - 1; i++)
			{
				sName = oParams.Keys[i];
				// Mid is called with a 1-based start here, so the first test compares the first
				// four characters with "attr".
				if (StringFunctions.Mid(sName, 1, 4) == sATTR 
					|| sName == "vcsid" 
					|| sName == "aus_form_changed"
					|| sName == "ButtonLoad")
					oValues.set_Prop(oParams.Keys[i], oParams[i]);
			}

			return oValues;
		}
		
		/// <summary>
		/// Parses the filtered values into grouped AttributeInfos and converts them into an
		/// AttributeSetType whose attributeSetID is lCsid.
		/// </summary>
		public static com.ebay.developer.AttributeSetType goGetAttributeSet(ClientInfo oClientInfo, DynamicObject oValues, int lCsid)
		{
			com.ebay.developer.AttributeSetType oAttributeSetType = null;
			Collection oAttributeInfos = moGetAttributeInfos(oClientInfo, oValues);

			if (oAttributeInfos != null)
				oAttributeSetType = goGetAttributeSet(oClientInfo, oAttributeInfos, lCsid);

			return oAttributeSetType;
		}

		/// <summary>
		/// Builds one AttributeType per entry of the grouped collection, at the same index. A
		/// two-member group becomes an ID with a literal. A three-member group is read as day,
		/// month and year and becomes a date literal. A lone year becomes a date literal for
		/// January 1. Any other single entry is converted directly.
		/// </summary>
		public static com.ebay.developer.AttributeSetType goGetAttributeSet(ClientInfo oClientInfo, Collection oAttributeInfos, int lCsid)
		{
			com.ebay.developer.AttributeSetType oAttributeSetType = new com.ebay.developer.AttributeSetType();
			oAttributeSetType.attributeSetID = lCsid;
			oAttributeSetType.attributeSetIDSpecified = true;
			com.ebay.developer.ValType oValType = null;
			AttributeInfo oAttributeInfo = null;
			com.ebay.developer.AttributeType oAttributeType = null;
			Collection oAttributes = null;
			int lCount = oAttributeInfos.Count();

			// The array has exactly one slot per entry. Entries that produce nothing, such as a
			// zero year, a group of another size or an incomplete date, leave their slot null.
			if (oAttributeInfos.Count() > 0)
                oAttributeSetType.Attribute = new com.ebay.developer.AttributeType[oAttributeInfos.Count() - 1 + 1];

			for (int i = 0; i <= oAttributeInfos.Count() - 1; i++)
			{
				if (oAttributeInfos[i].GetType() == typeof(Collection))
				{
					oAttributes = (Collection) oAttributeInfos[i];
					lCount = oAttributes.Count();
					// A pair is, for example, a chosen value ID plus a typed text for the same
					// attribute. Whichever member is ATTR_ID supplies the ValueID, and the other
					// supplies the literal. If neither member is ATTR_ID, nothing is written for
					// this slot.
					if (lCount == 2)
					{
						AttributeInfo oAttributeInfo1 = (AttributeInfo) oAttributes[0];
						AttributeInfo oAttributeInfo2 = (AttributeInfo) oAttributes[1];
						
						if (oAttributeInfo1.oType == AttributeInfo.wfAttributeType.ATTR_ID)
						{
							oAttributeType = moExtractAttr2(oAttributeInfo1, oAttributeInfo2);
							oAttributeSetType.Attribute[i] = oAttributeType;
						}
						else if (oAttributeInfo2.oType == AttributeInfo.wfAttributeType.ATTR_ID)
						{
							oAttributeType = moExtractAttr2(oAttributeInfo2, oAttributeInfo1);
							oAttributeSetType.Attribute[i] = oAttributeType;
						}
						else { }
					}

					else if (lCount == 3)
					{
						// Each date part is converted from its first value. A member of any other
						// kind leaves all three parts at 0.
						int lDay = 0;
						int lMonth = 0;
						int lYear = 0;
						for (int x = 0; x <= lCount - 1; x++)
						{
							oAttributeInfo = (AttributeInfo) oAttributes[x];
							switch (oAttributeInfo.oType)
							{
								case AttributeInfo.wfAttributeType.ATTR_DATE_D:
									lDay = DataTypeFunctions.glCInt(oAttributeInfo.asValues[0]);
									break;
								case AttributeInfo.wfAttributeType.ATTR_DATE_M:
									lMonth = DataTypeFunctions.glCInt(oAttributeInfo.asValues[0]);
									break;
								case AttributeInfo.wfAttributeType.ATTR_DATE_Y:
									lYear = DataTypeFunctions.glCInt(oAttributeInfo.asValues[0]);
									break;
							}
						}
						// A zero in any part means the date was not fully entered, and the
						// attribute is skipped.
						if (lDay != 0
							&& lMonth != 0
							&& lYear != 0)
						{
							// The DateTime constructor throws ArgumentOutOfRangeException for
							// impossible dates, such as day 31 in a 30-day month.
							DateTime dtAttr = new DateTime(lYear, lMonth, lDay);
							oAttributeInfo = (AttributeInfo) oAttributes[0];
							oAttributes = new Collection();
							// The new value joins the year, month and day strings with no
							// separator. No padding is added in this code.
							oAttributeInfo = new AttributeInfo(oAttributeInfo.sCsId, 
								oAttributeInfo.sAttributeId, 
								new string[] {DataTypeFunctions.gsCStr(dtAttr.Year) 
									+ DataTypeFunctions.gsCStr(dtAttr.Month)
									+ DataTypeFunctions.gsCStr(dtAttr.Day)},
								AttributeInfo.wfAttributeType.ATTR_TEXT_DATE);
							oAttributes.Add(oAttributeInfo, oAttributeInfo.sAttributeId);
							oAttributeType = moExtractAttr(oAttributeInfo);
							oAttributeSetType.Attribute[i] = oAttributeType;
						}
					}
				}
				else 
				{
					oAttributeInfo = (AttributeInfo) oAttributeInfos[i];
					// A lone year, with no day or month sent, becomes January 1 of that year. A
					// year that converts to 0 is skipped, and its slot stays null.
					if (oAttributeInfo.oType == AttributeInfo.wfAttributeType.ATTR_DATE_Y)
					{
						if (DataTypeFunctions.glCInt(oAttributeInfo.asValues[0]) == 0)
							continue;
						DateTime dtAttr = new DateTime(DataTypeFunctions.glCInt(oAttributeInfo.asValues[0]), 1, 1);
						oAttributeInfo = new AttributeInfo(oAttributeInfo.sCsId, 
							oAttributeInfo.sAttributeId,
							new string[] {DataTypeFunctions.gsCStr(dtAttr.Year) 
								+ DataTypeFunctions.gsCStr(dtAttr.Month)
								+ DataTypeFunctions.gsCStr(dtAttr.Day)},
							AttributeInfo.wfAttributeType.ATTR_TEXT_DATE);
						oAttributeType = moExtractAttr(oAttributeInfo);
						oAttributeSetType.Attribute[i] = oAttributeType;
					}
					else
					{
						oAttributeType = moExtractAttr(oAttributeInfo);
						oAttributeSetType.Attribute[i] = oAttributeType;
					}
				}
			}
			return oAttributeSetType;
		}

		/// <summary>
		/// Decodes every "attr…" property into an AttributeInfo keyed by attribute id. Non-matching
		/// properties are ignored.
		/// </summary>
		internal static Collection moGetAttributeInfos(ClientInfo oClientInfo, DynamicObject oValues)
		{
			int lCsid = oValues.get_lProp("vcsid", 0);
			string [] asValues = null;
			string sName = string.Empty;
			string sType = string.Empty;
			int lPos = 0;
			AttributeInfo.wfAttributeType oType = AttributeInfo.wfAttributeType.ATTR_ID;
			Collection oAttributeInfos = new Collection();

			foreach (Sys.Tools.DynamicObjectProperty oProp in oValues)
			{
				lPos = 0;
				sType = string.Empty;
				asValues = null;
				oType = AttributeInfo.wfAttributeType.ATTR_ID;
				sName = oProp.sName;
				if (!sName.StartsWith(sATTR) 
					&& !sName.StartsWith(sATTR_D)
					&& !sName.StartsWith(sATTR_T))
					continue;
				// Multi-selects post several values joined by commas, so the values are split
				// here.
				asValues = StringFunctions.Split(DataTypeFunctions.gsCStr(oProp.vntValue), sSEP);
				// Drops the leading "attr", so "attr12_345" becomes "12_345".
				sName = StringFunctions.Mid(oProp.sName, sATTR.Length + 1);

				// Date keys end in a type suffix. For "attr_d12_345_m" the rest is "_d12_345_m".
				// The last "_" is at index 8, so sType becomes "_m", sName becomes "_d12_345", and
				// then "12_345". The result is ATTR_DATE_M. An unknown suffix leaves the kind at
				// ATTR_ID.
				if (sName.StartsWith(sUSD))
				{
					lPos = sName.LastIndexOf(sUS);
					sType = StringFunctions.Mid(sName, lPos + 1);
					sName = StringFunctions.Mid(sName, 1, lPos);
					sName = StringFunctions.Mid(sName, sUSD.Length + 1);
					if (sUSC == sType)
						oType = AttributeInfo.wfAttributeType.ATTR_TEXT;
					else if (sUSD == sType)
						oType = AttributeInfo.wfAttributeType.ATTR_DATE_D;
					else if (sUSM == sType)
						oType = AttributeInfo.wfAttributeType.ATTR_DATE_M;
					else if (sUSY == sType)
						oType = AttributeInfo.wfAttributeType.ATTR_DATE_Y;
				}
				else if (sName.StartsWith(sUST))
				{
					// "_t12_345" becomes "12_345", with the value taken as free text.
					sName = StringFunctions.Mid(sName, sUST.Length + 1);
					oType = AttributeInfo.wfAttributeType.ATTR_TEXT;
				}
				else
				{
					// Plain keys are ID selections, and more than one comma-separated value makes
					// them ATTR_IDS.
					if (asValues.Length > 1)
						oType = AttributeInfo.wfAttributeType.ATTR_IDS;
					else
						oType = AttributeInfo.wfAttributeType.ATTR_ID;
				}
				// The first "_" separates the two ids. For "12_345", lPos is 2, so sCsId is "12"
				// and sAttributeId is "345".
				lPos = sName.IndexOf(sUS);

				AttributeInfo oAttributeInfo = null;
				oAttributeInfo = new AttributeInfo(StringFunctions.Mid(sName, 1, lPos), StringFunctions.Mid(sName, lPos + 2), asValues, oType);

				// Infos are keyed by attribute id alone. On a repeat, the stored entry is replaced
				// by a Collection holding the old and new infos under the same key, and later
				// repeats are appended to it. The day, month and year of one attribute therefore
				// end up as a three-member group.
				if (oAttributeInfos.get_bItemExists(oAttributeInfo.sAttributeId))
				{
					if (oAttributeInfos[oAttributeInfo.sAttributeId].GetType() == typeof(Collection))
						((Collection) oAttributeInfos[oAttributeInfo.sAttributeId]).Add(oAttributeInfo, oAttributeInfo.sAttributeId);
					else
					{
						Collection oConcatAttributeInfo = new Collection();
						oConcatAttributeInfo.Add(oAttributeInfos[oAttributeInfo.sAttributeId]);
						oConcatAttributeInfo.Add(oAttributeInfo);
						oAttributeInfos.Remove(oAttributeInfo.sAttributeId);
						oAttributeInfos.Add(oConcatAttributeInfo, oAttributeInfo.sAttributeId);
					}
				}
				else
					oAttributeInfos.Add(oAttributeInfo, oAttributeInfo.sAttributeId);
			}
			return oAttributeInfos;
		}

		/// <summary>
		/// Builds an XML fragment of Attribute elements for entries whose sCsId equals sCsid. For a
		/// group, the first member's sCsId decides.
		/// </summary>
		internal static string msGetAttributeXml(ClientInfo oClientInfo, Collection oAttributeInfoCol, string sCsid)
		{
			FastString oHtml = new FastString();
			FastString oHtml2 = new FastString();
			Collection oCol = null;

			for (int i = 0; i <= oAttributeInfoCol.Count() - 1; i++)
			{
				if (oAttributeInfoCol[i].GetType() == typeof(Collection))
				{
					oCol = (Collection) oAttributeInfoCol[i];
					AttributeInfo oInfo = (AttributeInfo) oCol[0];
					if (sCsid == oInfo.sCsId)
					{
						oHtml.bAppend("<Attribute id=\"");
						oHtml.bAppend(oInfo.sAttributeId);
						oHtml.bAppend("\">");
						for (int x = 0; x <= oCol.Count() - 1; x++)  
							oHtml2.bAppend(msExtractInfo((AttributeInfo) oCol[x]));

						// When the members produced <Value> elements, such as day, month and year
						// parts, all their inner tags are merged into one Value element. For
						// example, <Value><Day>7</Day></Value><Value><Month>3</Month></Value>
						// becomes <Value><Day>7</Day><Month>3</Month></Value>. Fragments like
						// <Value id="…"/> do not contain "<Value>", so they are appended
						// unchanged.
						if (StringFunctions.InStr(-1, oHtml2.sString, "<Value>") > 0)
						{
							oHtml2.bReplace("<Value>", string.Empty);
							oHtml2.bReplace("</Value>", string.Empty);
							oHtml.bAppend("<Value>");
							oHtml.bAppend(oHtml2.sString);
							oHtml.bAppend("</Value>");
						}
						else
							oHtml.bAppend(oHtml2.sString);
						// The scratch buffer is reused for the next group, so it is emptied here.
						oHtml2.bClear();
						oHtml.bAppend("</Attribute>");
					}
				}
				else
				{
					AttributeInfo oInfo = (AttributeInfo) oAttributeInfoCol[i];
					if (sCsid == oInfo.sCsId)
					{
						oHtml.bAppend("<Attribute id=\"");
						oHtml.bAppend(oInfo.sAttributeId);
						oHtml.bAppend("\">");
					oHtml.bAppend(msExtractInfo(oInfo));
					oHtml.bAppend("</Attribute>");
					}
				}
			}
			return oHtml.sString;
		}
		
		/// <summary>
		/// Returns the XML fragment for one info, according to its kind. ATTR_IDS gives one Value
		/// element per value. ATTR_TEXT_DATE, and any kind not listed, gives an empty string.
		/// </summary>
		internal static string msExtractInfo(AttributeInfo oInfo)
		{
			FastString oHtml = new FastString();
			if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_ID)
			{
				oHtml.bAppend("<Value id=\"");
				oHtml.bAppend(oInfo.asValues[0]);
				oHtml.bAppend("\"/>");
			}
			else if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_IDS)
			{
				for (int i = 0; i <= oInfo.asValues.Length - 1; i++)
				{
					oHtml.bAppend("<Value id=\"");
					oHtml.bAppend(oInfo.asValues[i]);
					oHtml.bAppend("\"/>");
				}				
			}
			else if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_TEXT)
			{
				oHtml.bAppend("<Value><Name>");
				// Only free text is escaped for XML here. ID and date values are appended as they
				// are.
				oHtml.bAppend(System.Security.SecurityElement.Escape(oInfo.asValues[0]));
				oHtml.bAppend("</Name></Value>");
			}
			else if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_DATE_D)
			{
				oHtml.bAppend("<Value><Day>");
				oHtml.bAppend(oInfo.asValues[0]);
				oHtml.bAppend("</Day></Value>");
			}
			else if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_DATE_M)
			{
				oHtml.bAppend("<Value><Month>");
				oHtml.bAppend(oInfo.asValues[0]);
				oHtml.bAppend("</Month></Value>");
			}
			else if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_DATE_Y)
			{
				oHtml.bAppend("<Value><Year>");
				oHtml.bAppend(oInfo.asValues[0]);
				oHtml.bAppend("</Year></Value>");
			}
			else if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_TEXT_DATE)
			{
				// Nothing to do here...
			}
		
			return oHtml.sString;
		}

        /// <summary>
        /// Builds an AttributeType whose attributeID is the converted sAttributeId. ATTR_ID gives
        /// one ValueID. ATTR_IDS gives one ValueID per comma-separated value. Every other kind uses
        /// the first value as a ValueLiteral.
        /// </summary>
        private static com.ebay.developer.AttributeType moExtractAttr(AttributeInfo oInfo)
		{
            com.ebay.developer.AttributeType oAttributeType = new com.ebay.developer.AttributeType();
			oAttributeType.attributeID = DataTypeFunctions.glCInt(oInfo.sAttributeId);
			oAttributeType.attributeIDSpecified = true;
            com.ebay.developer.ValType oValType = null;

			if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_ID)
			{
                oValType = new com.ebay.developer.ValType();
				oValType.ValueID = DataTypeFunctions.glCInt(oInfo.asValues[0]);
                oValType.ValueIDSpecified = true;
                oAttributeType.Value = new com.ebay.developer.ValType[1];
                oAttributeType.Value[0] = oValType;
			}
			else if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_IDS)
			{
				if (oInfo.asValues.Length > 1)
                    oAttributeType.Value = new com.ebay.developer.ValType[oInfo.asValues.Length - 1 + 1];
				else
                    oAttributeType.Value = new com.ebay.developer.ValType[1];

				for (int i = 0; i <= oInfo.asValues.Length - 1; i++)
				{
					oValType = new com.ebay.developer.ValType();
					oValType.ValueID = DataTypeFunctions.glCInt(oInfo.asValues[i]);
					oValType.ValueIDSpecified = true;
					oAttributeType.Value[i] = oValType;
				}
			}
			else
			{
                // Text, date-part and joined-date values all end up here as literals.
                oValType = new com.ebay.developer.ValType();
				oValType.ValueLiteral = oInfo.asValues[0];
                oAttributeType.Value = new com.ebay.developer.ValType[1];
                oAttributeType.Value[0] = oValType;
			}

			return oAttributeType;
		}

        /// <summary>
        /// Combines several infos of one attribute into a single AttributeType. The first pass
        /// counts the slots needed: each value of an ATTR_IDS info, and one for each other info.
        /// The second pass fills them in the same order, with IDs as ValueID and anything else as
        /// ValueLiteral. The attribute id is taken from the first info.
        /// </summary>
        private static com.ebay.developer.AttributeType moExtractAttr(AttributeInfo[] oInfos)
        {
            com.ebay.developer.ValType oValType = null;
            com.ebay.developer.AttributeType oAttributeType = new com.ebay.developer.AttributeType();
            oAttributeType.attributeID = DataTypeFunctions.glCInt(oInfos[0].sAttributeId);
            oAttributeType.attributeIDSpecified = true;
            AttributeInfo oInfo = null;
            int lPos = 0;

            if (oInfos.Length > 0)
            {
                //count values 
                for (int i = 0; i <= oInfos.Length - 1; i++)
                {
                    oInfo = oInfos[i];
                    if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_IDS)
                    {
                        for (int y = 0; y <= oInfo.asValues.Length - 1; y++)
                            lPos += 1;
                    }
                    else
                        lPos += 1;
                }
                //initialize atty array with size of value
                oAttributeType.Value = new com.ebay.developer.ValType[lPos + 1];
                lPos = 0;
            }
            
            //create values
            for (int i = 0; i <= oInfos.Length - 1; i++)
            {
                oInfo = oInfos[i];
                if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_ID)
                {
                    oValType = new com.ebay.developer.ValType();
                    oValType.ValueID = DataTypeFunctions.glCInt(oInfo.asValues[0]);
                    oAttributeType.Value[lPos] = oValType;
                    lPos += 1;
                }
                else if (oInfo.oType == AttributeInfo.wfAttributeType.ATTR_IDS)
                {
                    for (int y = 0; y <= oInfo.asValues.Length - 1; y++)
                    {
                        oValType = new com.ebay.developer.ValType();
                        oValType.ValueID = DataTypeFunctions.glCInt(oInfo.asValues[y]);
                        oAttributeType.Value[lPos] = oValType;
                        lPos += 1;
                    }
                }
                else
                {
                    oValType = new com.ebay.developer.ValType();
                    oValType.ValueLiteral = oInfo.asValues[0];
                    oAttributeType.Value[lPos] = oValType;
                    lPos += 1;
                }
            }
            return oAttributeType;
        }

        /// <summary>
        /// Merges an ID info with a companion info into one value. The attribute id and the ValueID
        /// come from oInfo1, and the ValueLiteral comes from the first value of oInfo2.
        /// </summary>
        private static com.ebay.developer.AttributeType moExtractAttr2(AttributeInfo oInfo1, AttributeInfo oInfo2)
		{
            com.ebay.developer.AttributeType oAttributeType = new com.ebay.developer.AttributeType();
			oAttributeType.attributeID = DataTypeFunctions.glCInt(oInfo1.sAttributeId);
			oAttributeType.attributeIDSpecified = true;
            com.ebay.developer.ValType oValType = new com.ebay.developer.ValType();
			oValType.ValueID = DataTypeFunctions.glCInt(oInfo1.asValues[0]);
			oValType.ValueIDSpecified = true;
			oValType.ValueLiteral = oInfo2.asValues[0];
            oAttributeType.Value = new com.ebay.developer.ValType[1];
            oAttributeType.Value[0] = oValType;

			return oAttributeType;
		}
	}
}
