/*
 * Builds SQL WHERE and FROM fragments that select the addresses, and optionally contacts, of a
 * marketing target group, and maintains the per-group list of added, excluded and dynamically
 * computed addresses. A target group row supplies a combined filter string, a filter type, an
 * additive flag and contact settings. mGetFilterData turns these into AND or OR chains through
 * msClause, joins the tables that the filter items reference, and adds the contact join built by
 * msGetContactClause. gbRunDynamicTargetGroups refills the dynamic rows in
 * tdMarketingTargetGroupFilter through gbInsertAdditonalAddress, and the clause then reads those
 * rows back as subqueries.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;
using dorrador.Sys.Filter;
using System;


namespace dorrador.BusinessTasks.CRM.Marketing
{
    /// <summary>
    /// Stateless helpers: all members are static, and every call passes the ClientInfo used for
    /// database access, translation and permissions.
    /// </summary>
    public class TargetsAssignments
    {
			
    	/// <summary>
    	/// Recomputes the dynamic address rows of one target group: it removes the old dynamic
    	/// filter rows and all stored contacts of the group, then asks each configured provider
    	/// object for address IDs and writes them as additional-address rows tagged with the
    	/// provider's group name.
    	/// </summary>
    	public static bool gbRunDynamicTargetGroups(ClientInfo oClientInfo, int lTargetID)
    	{
          
			Recordset rsFilter;
			Recordset rsDef;
			
			IDynamicTargetGroups iDynTarget;
			
			string sComponent;
			string sTaskName;
			string sIDs;
			string sClause;
			
			string sMessage;
			
			string[] listIDs;
			
			int i;
			int iLast;
			
			// Becomes true after the first mandatory group has run; from then on
			// gbInsertAdditonalAddress is called in update-only mode, so later groups can only
			// relabel rows that already exist and never add new ones.
			bool bCleared=false;
			
			// Rows with a null DynamicGroupName are manual additions or exclusions and survive
			// this delete; only rows written by earlier dynamic runs are removed.
			sClause = "TargetGroupID="+lTargetID.ToString()+" and DynamicGroupName IS NOT NULL";
			DataMethods2.glDBDelete(oClientInfo,"tdMarketingTargetGroupFilter" ,sClause );
			DataMethods2.glDBDelete(oClientInfo,"tdMarketingTargetGroupContacts" ,"TargetGroupID="+lTargetID.ToString());
			
			// Mandatory groups sort first, so they run before any optional group and can narrow
			// the set before the optional ones touch it.
			rsFilter = DataMethods.grsGetDBRecordset(oClientInfo,"DynamicGroupName,IsMandatory","tdMarketingTargetGroupsDynamic","TargetGroupID="+lTargetID.ToString(),"","IsMandatory DESC" , PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			while(!rsFilter.EOF)
			{
			// Maps the group name to the component and full task name of the class that computes
			// it; a name with no definition is only logged.
			rsDef = DataMethods.grsGetDBRecordset(oClientInfo,"BusinessComponent,BusinessTaskFullName","tsDynamicTargetGroups","DynamicGroupName = "+DataTools.gsStr2Sql(rsFilter["DynamicGroupName"].sValue), "","",PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			
				if (!rsDef.EOF)
				{
					
					
					sComponent=rsDef["BusinessComponent"].sValue;
					sTaskName=rsDef["BusinessTaskFullName"].sValue;
	
					// The cast throws if the created object does not implement
					// IDynamicTargetGroups; a null result is handled below by logging.
					iDynTarget = (IDynamicTargetGroups)BasicFunctions.CreateObject(sComponent, sTaskName);
					
					
					if ((iDynTarget != null))
					{
						
						// A provider may answer with a semicolon-separated ID string; only when
						// that string is empty is its recordset method called instead.
						sIDs = iDynTarget.gsGetDynamicTargetGroup(oClientInfo,lTargetID);
						
						if (sIDs.bIsNotNullOrEmpty())
						{
							listIDs = StringFunctions.Split(sIDs,";");
					
							iLast = BasicFunctions.UBound(listIDs);
							// Each ID is converted with glCInt and inserted as an additional
							// address carrying this group's name.
							for (i=0;i<=iLast;i++) gbInsertAdditonalAddress(oClientInfo,lTargetID,DataTypeFunctions.glCInt(listIDs[i]), true, rsFilter["DynamicGroupName"].sValue, bCleared);
						}
						else
						{
							// rsDef is reused here for the provider's recordset, which must expose
							// an AddressID column.
							rsDef=iDynTarget.grsGetDynamicTargetGroup(oClientInfo, lTargetID);
							while (!rsDef.EOF)
							{
								
								gbInsertAdditonalAddress(oClientInfo,lTargetID,rsDef["AddressID"].lValue, true, rsFilter["DynamicGroupName"].sValue, bCleared);
								rsDef.MoveNext();
							}
						}
						
						// Example with two mandatory groups A then B: A inserts its addresses and
						// sets bCleared; B can only relabel rows already present to B, and this
						// delete then drops the A-only rows, leaving the addresses common to A and
						// B.
						if (rsFilter["IsMandatory"].bValue)
						{
							sClause = "TargetGroupID="+lTargetID.ToString()+" and DynamicGroupName IS NOT NULL AND DynamicGroupName<>"+rsFilter["DynamicGroupName"].sValue.gs2Sql();
							DataMethods2.glDBDelete(oClientInfo,"tdMarketingTargetGroupFilter" ,sClause );
							bCleared=true;
						}
					}
					else
					{
    					// The translated message text must contain the $1$ placeholder, which is
    					// replaced by the group name.
    					sMessage = Dictionary.gsTranslate(oClientInfo,"Zielgruppe kann nicht erzeugt werden:$1$");
    					sMessage = StringFunctions.Replace(sMessage,"$1$",rsFilter["DynamicGroupName"].sValue);
    					oClientInfo.LogSysEvent(sMessage);	
    		
					}
					
				}
				else
				{
					sMessage = Dictionary.gsTranslate(oClientInfo,"Unbekannte dynamische Zielgruppe:$1$");
					sMessage = StringFunctions.Replace(sMessage,"$1$",rsFilter["DynamicGroupName"].sValue);
					oClientInfo.LogSysEvent(sMessage);		
				}
					
				rsFilter.MoveNext();
			}
			

			
    		// Returns true on every path; failures are reported only through LogSysEvent.
    		return true;
    	}
    	
    	
    	
    	/// <summary>
    	/// Writes a row with no dynamic group name, the form used for manual additions and
    	/// exclusions.
    	/// </summary>
    	public static bool gbInsertAdditonalAddress(ClientInfo oClientInfo, int lTargetGroupID, int lAddressID, bool bAdditionalAddress)
    	{
    		return gbInsertAdditonalAddress(oClientInfo, lTargetGroupID, lAddressID, bAdditionalAddress,"");
    	}
    	
		
    	/// <summary>
    	/// Inserts when no row exists yet, because update-only mode is off here.
    	/// </summary>
    	public static bool gbInsertAdditonalAddress(ClientInfo oClientInfo, int lTargetGroupID, int lAddressID, bool bAdditionalAddress,string sDynamicTargetGroup)
    	{
    		return gbInsertAdditonalAddress(oClientInfo, lTargetGroupID, lAddressID, bAdditionalAddress, sDynamicTargetGroup,false);
    	}
		
    	/// <summary>
    	/// Upserts one address row of a target group in tdMarketingTargetGroupFilter, keyed by
    	/// TargetGroupID and AddressID; when bOnlyUpdate is set, a missing row is left missing.
    	/// </summary>
    	public static bool gbInsertAdditonalAddress(ClientInfo oClientInfo, int lTargetGroupID, int lAddressID, bool bAdditionalAddress,string sDynamicTargetGroup, bool bOnlyUpdate)
		{		
			
			string sClause;
			string sInsert;
			
			sClause="TargetGroupID="+lTargetGroupID.ToString()+" AND AddressID="+lAddressID.ToString();
			// The existence check ignores DynamicGroupName, so at most one row per address and
			// group is expected.
			if (DataMethods.gbDBExists(oClientInfo,"AddressID","tdMarketingTargetGroupFilter", sClause ,PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
                // Without a group name only the AdditionalAddress flag is changed, whatever the
                // row's current group name.
                if (sDynamicTargetGroup.bIsNullOrEmpty())
                {
				    DataMethods2.glDBUpdate(oClientInfo,"tdMarketingTargetGroupFilter","AdditionalAddress="+DataTypeFunctions.glCInt(bAdditionalAddress).ToString(), sClause);
                }
				else
				{
				    // The extra DynamicGroupName IS NOT NULL condition keeps a dynamic run from
				    // overwriting a manual row; such an address keeps its manual flag and gets no
				    // dynamic row.
				    DataMethods2.glDBUpdate(oClientInfo,"tdMarketingTargetGroupFilter","AdditionalAddress="+DataTypeFunctions.glCInt(bAdditionalAddress).ToString()+",DynamicGroupName="+ sDynamicTargetGroup.gs2Sql(), sClause+ " AND DynamicGroupName IS NOT NULL");
				}
			}
			else if (!bOnlyUpdate)
			{
				
				// The placeholders $1$ to $4$ are replaced in order; only the group name is passed
				// through gsStr2Sql, while the numeric values are inserted as they are.
				sInsert="INSERT tdMarketingTargetGroupFilter(AddressID,TargetGroupID,AdditionalAddress,DynamicGroupName) VALUES($1$,$2$,$3$,$4$)";
    			sInsert = StringFunctions.Replace(sInsert, "$1$", lAddressID);
    			sInsert =  StringFunctions.Replace(sInsert,"$2$",lTargetGroupID);
    			sInsert =  StringFunctions.Replace(sInsert,"$3$",DataTypeFunctions.glCInt(bAdditionalAddress));
    			sInsert =  StringFunctions.Replace(sInsert,"$4$",DataTools.gsStr2Sql(sDynamicTargetGroup));
    			DataMethods2.glDBExecute(oClientInfo,sInsert,PublicEnums.wfEnumDataSources.wfDataSourceData, true);
			}
			 
			// Always true, even when nothing was written in update-only mode.
			return true;
		}
    	
    	
    	
    	/// <summary>
    	/// Builds the clause for the static part of a group: excluded addresses stay in, one row
    	/// per address, and dynamic rows are neither applied nor recalculated.
    	/// </summary>
    	public static void gGetBaseTargetClause(ClientInfo oClientInfo, int lTargetID, ref string sClause,ref string sFrom)
    	{
			string sTmp="";
			
			gGetTargetClause(oClientInfo, Convert.ToString(lTargetID),ref sClause, ref sFrom,false,true,ref sTmp, true);
			
    	}
    	
    	/// <summary>
    	/// Defaults to one row per address and discards the contact column expression.
    	/// </summary>
    	public static void gGetTargetClause(ClientInfo oClientInfo, string sTargetID,ref string sClause, ref string sFrom, bool bExclude)
    	{
			string sTmp="";
			
			gGetTargetClause(oClientInfo, sTargetID,ref sClause, ref sFrom,bExclude,true,ref sTmp);
			
    	}
    
    	/// <summary>
    	/// Defaults bNoDynamic to false, so dynamic rows are applied and may be recalculated.
    	/// </summary>
    	public static void gGetTargetClause(ClientInfo oClientInfo, string sTargetID,ref string sClause, ref string sFrom, bool bExclude, bool bSingleAddress, ref string sContactField)
    	{
			gGetTargetClause(oClientInfo,sTargetID,ref sClause,ref sFrom,bExclude,bSingleAddress, ref sContactField,false);
		}
			
		/// <summary>
		/// Loads the target group row and hands its filter settings to mGetFilterData; sFrom is
		/// only appended to, so the caller must pass a FROM text that already contains tdAddresses.
		/// </summary>
		public static void gGetTargetClause(ClientInfo oClientInfo, string sTargetID,ref string sClause, ref string sFrom, bool bExclude, bool bSingleAddress, ref string sContactField, bool bNoDynamic)
		{
			// Reset first, so an unknown group ID returns an empty clause while sFrom and
			// sContactField are left as the caller passed them.
			sClause = "";
    		
			Recordset rsDef;
    		string sDef;
    	
    		sDef = "SELECT * FROM tdMarketingTargetGroups WHERE TargetGroupID = " + DataTypeFunctions.glCInt(sTargetID);
    		rsDef = DataMethods.grsGetDBRecordsetDirect(oClientInfo,sDef);
    	
    		if(rsDef.EOF) return;
    		
    		string sFilter;
    		// TargetGroupFilterAll selects the address type restriction applied in mGetFilterData,
    		// and a nonzero Additive makes the filter items combine with OR instead of AND.
    		int lFilterAll = rsDef.get_Fields("TargetGroupFilterAll").lValue;
    		int lAdditive = rsDef.get_Fields("Additive").lValue;
    		
    		sFilter = rsDef.get_Fields("TargetGroupFilter").sValue;
    		
    		mGetFilterData(oClientInfo,sFilter,ref sClause,ref sFrom, DataTypeFunctions.glCInt(sTargetID), bExclude, lFilterAll, lAdditive, bSingleAddress, ref sContactField, bNoDynamic);
    		
    	}
    	
		/// <summary>
		/// Assembles the full address selection in several stages: filter items, type restriction,
		/// attribute and event conditions, permissions, exclusion list, dynamic and manual rows,
		/// active flag, the contact join, and finally an event that may rewrite the result.
		/// </summary>
		private static void mGetFilterData(ClientInfo oClientInfo, string sFilter,ref string sClause,ref string sFrom, int lTargetID, bool bExclude, int lFilter, int lAdditive, bool bSingleAddress, ref string sContactField, bool bNoDynamic)
		{
			
			CombinedFilter oCombFilter = new CombinedFilter();
			CombinedFilterItem oCombFilterItem;
			
			
			string sKeyColumn="";
			string sValues="";
			// Used as a set of table names: adding an existing key throws and is ignored, so each
			// join below is appended once.
			Collection colTables = new Collection();
			string sTable="";
			bool bCustomers=false;
			bool bProspects=false;
			bool bSuppliers=false;
			bool bEmployees=false;
			string sAdrClause;
			string sContactClause;
			string sContactQuery="";
			
			int i;
			
			
			// The combined filter is read 1-based in the loop but indexed 0-based through oItem.
			oCombFilter.bInit(oClientInfo,sFilter);

			int iLast= oCombFilter.lItemCount;
			for (i=1;i<=iLast;i++)
			{
				
				oCombFilterItem = oCombFilter.oItem(i-1);
				
				// Contact items restrict only the contact subclause built later; if there are
				// several, the last one wins.
				if (StringFunctions.LCase(oCombFilterItem.sItem) == "contacts")
				{
					
					if (oCombFilterItem.bKeySelect) sContactQuery =  "tdContacts.ContactID IN (" + oCombFilterItem.sItemKeys+ ")";
						else sContactQuery = oCombFilterItem.sFilterQuery;
					
				}
				else
				{
					// Key selections become an IN list on the entity's key column; other items
					// contribute their own query text unchanged.
					if(oCombFilterItem.bKeySelect)
					{
						bool  bSeparate = false;
						switch(StringFunctions.LCase(oCombFilterItem.sItem))
						{
							case("addresses"):
								sKeyColumn = "tdAddresses.AddressID";
								break;
							case("customers"):
								sKeyColumn = "tdCustomers.CustomerID";
								break;
							case("prospects"):
								sKeyColumn = "tdProspects.ProspectID";
								break;
							case("suppliers"):
								sKeyColumn = "tdSuppliers.SupplierID";
								break;
							case("marketinggroups"):
								bSeparate=true;
								sKeyColumn = "tdMarketingGroupMembers.MarketingGroup";
								break;
							case("marketingattributes"):
								bSeparate = true;
								sKeyColumn = "tdAddresses.MarketingAttribute";
								break;
							case("industries"):
								sKeyColumn = "tdAddressSectors.IndustrySectorID";
								break;
							case("representatives"):
								// With filter type 1 the representative is taken from the customer
								// record, otherwise from the address itself.
								if (lFilter == 1) sKeyColumn = "tdCustomers.Representative";
								else sKeyColumn = "tdAddresses.AddrRepresentativeID";
								break;
							case("employees"):
								sKeyColumn = "tdEmployees.EmployeeID";
								break;
						}
						
						
						sValues = oCombFilterItem.sItemKeys;
						// Group names and attribute names are text keys, so the comma list is
						// converted to quoted SQL values; the other keys are used as they stand.
						if (bSeparate) sValues = DataTools.gsSeparetedStringToSQL(sValues,",");
						
						// Example with Additive=1 and items A and B: the chain becomes "A OR B";
						// with Additive=0 it is ANDed instead.
						sClause = msClause(sClause,sKeyColumn+" IN (" + sValues + ")",lAdditive);
						
					}
					else
					{
						sClause = msClause(sClause,oCombFilterItem.sQuery,lAdditive);
					}
					
				
				
					
					// Records which joins the item's query or key column needs.
					switch(StringFunctions.LCase(oCombFilterItem.sItem))
					{
						case ("customers"):
							sTable = "tdCustomers";
							break;
						case ("prospects"):
							sTable = "tdProspects";
							break;
						case ("suppliers"):
							sTable = "tdSuppliers";							
							break;
						case ("marketinggroups"):
							sTable = "tdMarketingGroupMembers";
							break;
						case ("marketingattributes"):
							sTable = "tdMarketingAttributes";
							break;
						case ("industries"):
							sTable = "tdAddressSectors";
							break;
						case ("representatives"):
							// The representative join refers to tdCustomers.Representative, so
							// tdCustomers is added first, which puts its join ahead of
							// tdRepresentatives.
							if (lFilter == 1)
							{
								sTable = "tdCustomers";
								try
								{
									colTables.Add(sTable,sTable,-1,-1);
								}
								catch
								{}
								
							}
							sTable = "tdRepresentatives";
							break;
						case ("employees"):
							sTable = "tdEmployees";
							break;
					}
					try
					{
						colTables.Add(sTable,sTable,-1,-1);
					}
					catch
					{}
					
					
				} //Contacts
					
			}
					
			// Appends LEFT JOINs for the collected tables in the order they were added, so rows
			// without a match in a joined table are kept.
			int iCountLast = colTables.Count()-1;
			for (i=0;i<=iCountLast;i++)
			{
				sTable = Convert.ToString(colTables[i]);
				switch(sTable)
				{
					case("tdCustomers"):
						sFrom = sFrom + " LEFT JOIN tdCustomers ON tdCustomers.AddressID = tdAddresses.AddressID " +
						"LEFT JOIN tdTours ON tdCustomers.TourID = tdTours.TourID " +
						"LEFT JOIN tdSalesDistricts ON tdSalesDistricts.SalesDistrictID = tdCustomers.SalesDistrictID ";
						// These flags keep the type restriction below from joining the same table
						// a second time.
						bCustomers=true;
						break;
					case("tdProspects"):
						sFrom = sFrom + " LEFT JOIN tdProspects ON tdAddresses.AddressID =  tdProspects.AddressID ";
						bProspects = true;
						break;
					case("tdSuppliers"):
						sFrom = sFrom + " LEFT JOIN tdSuppliers ON tdSuppliers.AddressID = tdAddresses.AddressID " +
						"LEFT JOIN tdTours ON tdSuppliers.TourID = tdTours.TourID " +
						"LEFT JOIN tdSalesDistricts  ON tdSalesDistricts.SalesDistrictID = tdSuppliers.SalesDistrictID ";
						bSuppliers = true;
						break;
					case ("tdMarketingGroupMembers"):
						sFrom = sFrom + " LEFT JOIN tdMarketingGroupMembers ON tdAddresses.AddressID = tdMarketingGroupMembers.AddressID " +
						" LEFT JOIN tdMarketingGroups ON tdMarketingGroups.MarketingGroupName = tdMarketingGroupMembers.MarketingGroup ";
						break;
					case ("tdMarketingAttributes"):
						sFrom = sFrom + " LEFT JOIN tdMarketingAttributes ON tdAddresses.MarketingAttribute = tdMarketingAttributes.AttributeName ";
						break;
					case ("tdAddressSectors"):
						sFrom = sFrom + " LEFT JOIN tdAddressSectors ON tdAddresses.AddressID = tdAddressSectors.AddressID " +
						" LEFT JOIN tdIndustrySectors ON tdIndustrySectors.SectorID = tdAddressSectors.IndustrySectorID ";
						break;
					case ("tdEmployees"):
						sFrom = sFrom + " LEFT JOIN tdEmployees ON tdEmployees.AddressID = tdAddresses.AddressID ";
						bEmployees = true;
						break;
					case("tdRepresentatives"):
						// Filter type 4 adds its own representatives join on AddressID below, so
						// none is added here for it.
						if (lFilter == 1)
							sFrom = sFrom + " LEFT JOIN tdRepresentatives ON tdRepresentatives.RepresentativeID = tdCustomers.Representative ";
						else if (lFilter != 4)
							sFrom = sFrom + " LEFT JOIN tdRepresentatives ON tdRepresentatives.RepresentativeID = tdAddresses.AddrRepresentativeID ";
						break;

				}
					
					
			}
				
			// msClauseOr adds no parentheses, so the OR chain is wrapped before any AND is applied
			// to it.
			if (lAdditive != 0 && sClause.bIsNotNullOrEmpty()) sClause = "(" + sClause + ")";
			// Filter types: 0 none, 1 active customers, 2 and 7 active prospects (7 excluding
			// active customers), 8 active customers or prospects, 3 suppliers, 4 representatives,
			// 5 enabled employees, 6 addresses in none of these roles nor partners or competitors.
			switch (lFilter)
			{
				case 0:
					break;
				case 1:
					if (!bCustomers) sFrom = sFrom + " LEFT JOIN tdCustomers ON tdCustomers.AddressID = tdAddresses.AddressID " +
						" LEFT JOIN tdTours ON tdCustomers.TourID = tdTours.TourID "+
						"LEFT JOIN tdSalesDistricts ON tdSalesDistricts.SalesDistrictID = tdCustomers.SalesDistrictID ";
					// The type restriction is always ANDed, even in additive mode, onto the OR chain
					// built so far, which is wrapped in parentheses above.
					sClause = msClause(sClause,"tdAddresses.AddressID IN (SELECT AddressID FROM tdCustomers WHERE tdCustomers.Inactive=0)",0);
					break;
				case 2:
					if (!bProspects) sFrom = sFrom + " LEFT JOIN tdProspects ON tdProspects.AddressID = tdAddresses.AddressID ";
					sClause = msClause(sClause,"tdAddresses.AddressID IN (SELECT AddressID FROM tdProspects WHERE tdProspects.InActive=0)",0);
					break;
				case 8:
					if (!bCustomers) sFrom = sFrom + " LEFT JOIN tdCustomers ON tdCustomers.AddressID = tdAddresses.AddressID " +
						" LEFT JOIN tdTours ON tdCustomers.TourID = tdTours.TourID "+
						"LEFT JOIN tdSalesDistricts ON tdSalesDistricts.SalesDistrictID = tdCustomers.SalesDistrictID ";
					if (!bProspects) sFrom = sFrom + " LEFT JOIN tdProspects ON tdProspects.AddressID = tdAddresses.AddressID ";
					sClause = DataTools.gsClauseAnd(sClause, "(EXISTS( SELECT AddressID FROM tdCustomers WHERE tdAddresses.AddressID=tdCustomers.AddressID AND tdCustomers.InActive=0) OR EXISTS( SELECT AddressID FROM tdProspects WHERE tdAddresses.AddressID=tdProspects.AddressID AND tdProspects.InActive=0))",true);
					break;
				case 7:
					if (!bProspects) sFrom = sFrom + " LEFT JOIN tdProspects ON tdProspects.AddressID = tdAddresses.AddressID ";
					sClause = msClause(sClause,"tdAddresses.AddressID IN (SELECT AddressID FROM tdProspects WHERE tdProspects.InActive=0)",0);
					sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS( SELECT AddressID FROM tdCustomers WHERE tdAddresses.AddressID=tdCustomers.AddressID AND tdCustomers.InActive=0)",true);
					break;
				case 3:
					if (!bSuppliers) sFrom = sFrom + " LEFT JOIN tdSuppliers ON tdSuppliers.AddressID = tdAddresses.AddressID " +
						"LEFT JOIN tdTours ON tdSuppliers.TourID = tdTours.TourID " +
						"LEFT JOIN tdSalesDistricts ON tdSalesDistricts.SalesDistrictID = tdSuppliers.SalesDistrictID ";
					sClause = msClause(sClause,"tdAddresses.AddressID IN (SELECT AddressID FROM tdSuppliers WHERE tdSuppliers.Inactive=0)",0);
					break;
				case 4:
					sFrom = sFrom + " LEFT JOIN tdRepresentatives ON tdRepresentatives.AddressID = tdAddresses.AddressID ";
					sClause = msClause(sClause,"tdAddresses.AddressID IN (SELECT AddressID FROM tdRepresentatives)",0);
					break;
				case 5:
					if (!bEmployees) sFrom = sFrom + " LEFT JOIN tdEmployees ON tdEmployees.AddressID = tdAddresses.AddressID ";
					sClause = msClause(sClause,"tdAddresses.AddressID IN (SELECT AddressID FROM tdEmployees WHERE tdEmployees.IsDisabled=0)",0);
					break;
				case 6:
					sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS( SELECT AddressID FROM tdCustomers WHERE tdAddresses.AddressID=tdCustomers.AddressID AND tdCustomers.InActive=0)",true);
					sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS( SELECT AddressID FROM tdProspects WHERE tdAddresses.AddressID=tdProspects.AddressID AND tdProspects.InActive=0)",true);
					sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS( SELECT AddressID FROM tdSuppliers WHERE tdAddresses.AddressID=tdSuppliers.AddressID AND tdSuppliers.InActive=0)",true);
					sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS( SELECT AddressID FROM tdRepresentatives WHERE tdAddresses.AddressID=tdRepresentatives.AddressID)",true);
					sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS( SELECT AddressID FROM tdEmployees WHERE tdAddresses.AddressID=tdEmployees.AddressID)",true);
					sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS( SELECT AddressID FROM tdPartners WHERE tdAddresses.AddressID=tdPartners.AddressID AND tdPartners.InActive=0)",true);
					sClause = DataTools.gsClauseAnd(sClause, "NOT EXISTS( SELECT AddressID FROM tdCompetitors WHERE tdAddresses.AddressID=tdCompetitors.AddressID)",true);
					break;
			}
				
			int iCM;	
			
			// ContactMethod chooses which contacts are used and whether each contact gets its own
			// row; OnlyContacts decides whether a matching contact is required, forbidden or
			// optional.
			iCM = DataMethods.glGetDBValue(oClientInfo,"ContactMethod","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),0,PublicEnums.wfEnumDataSources.wfDataSourceData);
			int iCO;	
			iCO = DataMethods.glGetDBValue(oClientInfo,"OnlyContacts","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),0,PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			sContactClause = DataMethods.gsGetDBValue(oClientInfo,"AddressAttributesClause","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),"",PublicEnums.wfEnumDataSources.wfDataSourceData);
			// With OnlyContacts 3 the address attribute clause also passes when some contact of
			// the address matches the contact clause.
			if (sContactClause.bIsNotNullOrEmpty())
			{
					
				if (iCO==3)
				{
					
					sAdrClause=msGetContactClause(oClientInfo,lTargetID,iCM,sContactQuery, bNoDynamic);
					sContactClause = "("+sContactClause + ") OR ( EXISTS(SELECT ContactID FROM tdContacts WHERE " + sAdrClause+  ") ) ";
					
				}
						
									
				// Joined with AND or OR according to the additive flag, like the filter items.
				sClause = msClause(sClause, sContactClause,lAdditive);				
			}
				
			
			int iCRMEventID;
			int iCRMEvntType;
			iCRMEventID  = DataMethods.glGetDBValue(oClientInfo,"CRMEventID","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),0,PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (iCRMEventID != 0)
			{
				iCRMEvntType = DataMethods.glGetDBValue(oClientInfo,"CRMEventType","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),0,PublicEnums.wfEnumDataSources.wfDataSourceData);
				sContactClause = "EXISTS(SELECT * FROM tdCRMEventParticipants WHERE tdCRMEventParticipants.CRMAddressID=tdAddresses.AddressID "
					+ "  AND tdCRMEventParticipants.CRMEventID=" + iCRMEventID.ToString();
				
				// Event type 0 requires Participated=-1, type 1 requires Participated=0, and any
				// other type accepts every registered participant.
				if (iCRMEvntType == 0) sContactClause = sContactClause + "  AND Participated=-1)";
				else if (iCRMEvntType == 1) sContactClause = sContactClause + "  AND Participated=0)";
				else sContactClause = sContactClause + ")";
				
				sClause = msClause(sClause, sContactClause,lAdditive);
			}

			
			
			
			sAdrClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo,"Addresses"); 
			// The current clause is parenthesized so that an OR chain cannot bind to the
			// permission clause.
			sClause = DataTools.gsClauseAnd(sClause.bIsNotNullOrEmpty() ? "(" + sClause + ")" : sClause, sAdrClause);
				

			// An empty selection becomes 1=1, so the parentheses added later never wrap an empty
			// string.
			if (StringFunctions.Trim(sClause).bIsNullOrEmpty()) sClause=" 1=1 ";
				
			
			// Without bExclude the addresses marked AdditionalAddress=0 for this group are removed
			// from the result.
			if (!bExclude)
			{
				sClause="("+sClause+")";
				sClause = msClause(sClause,"(tdAddresses.AddressID NOT IN " +
					"(SELECT AddressID FROM tdMarketingTargetGroupFilter  WHERE TargetGroupID = " +lTargetID.ToString() +
					"   AND AdditionalAddress=0))",0);
			}
			
	
			bool bDynamicFileted = DataMethods.gbDBExists(oClientInfo, "DynamicGroupName","tdMarketingTargetGroupsDynamic", "TargetGroupID="+lTargetID.ToString(),PublicEnums.wfEnumDataSources.wfDataSourceData);
			
		    // With dynamic definitions present, the result is limited to the addresses of the
		    // dynamic rows.
		    if (!bNoDynamic & bDynamicFileted)
			{
				
				sClause = msClause(sClause,"(tdAddresses.AddressID IN (SELECT AddressID FROM tdMarketingTargetGroupFilter  WHERE TargetGroupID = " + lTargetID.ToString() +
					"   AND DynamicGroupName IS NOT NULL   AND AdditionalAddress=-1))",0);
			
				// The recalculation runs after the clause text is built; this works because the
				// clause reads tdMarketingTargetGroupFilter through a subquery only when the
				// caller executes it.
				if (DataMethods.gbGetDBValue(oClientInfo, "AutoRecalcDynamic", "tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),false,PublicEnums.wfEnumDataSources.wfDataSourceData)) 
					gbRunDynamicTargetGroups(oClientInfo, lTargetID);
				
			}

			if (DataMethods.gbDBExists(oClientInfo, "AddressID", "tdMarketingTargetGroupFilter"
				,"TargetGroupID="+lTargetID.ToString()+" AND DynamicGroupName IS NULL AND AdditionalAddress=-1",PublicEnums.wfEnumDataSources.wfDataSourceData))
			{		  

				// Manual additions are ORed onto the whole clause without parentheses; since SQL
				// binds AND tighter than OR, they are included whatever the filter says.
				sClause = msClause(sClause,"(tdAddresses.AddressID IN (SELECT AddressID FROM tdMarketingTargetGroupFilter  WHERE TargetGroupID = " + lTargetID.ToString() +
					"   AND DynamicGroupName IS NULL   AND AdditionalAddress=-1))",-1);
			}
			
			
			// Applied last among the address conditions, so inactive addresses are dropped even
			// when added by hand.
			sClause = DataTools.gsClauseAnd("("+sClause+") " , "tdAddresses.InActive=0");
	
			

			sContactField = " 0 AS ContactID ";
			
			// One row per address: OnlyContacts -1 requires at least one matching contact, 2
			// requires none, and other values ignore contacts.
			if (iCM == 0 | bSingleAddress)
			{
				
				if (iCO == -1)
				{
					if (sClause.bIsNotNullOrEmpty()) sClause = "("+sClause+")";
					
					sAdrClause = msGetContactClause(oClientInfo,lTargetID,iCM,sContactQuery, bNoDynamic);
					sClause = DataTools.gsClauseAnd(sClause," EXISTS(SELECT ContactID FROM tdContacts WHERE " + sAdrClause+ ") ");
				}
				else if (iCO == 2)
				{
					if (sClause.bIsNotNullOrEmpty()) sClause = "("+sClause+")";
					
					sAdrClause = msGetContactClause(oClientInfo,lTargetID,iCM,sContactQuery, bNoDynamic);
					sClause = DataTools.gsClauseAnd(sClause," NOT EXISTS(SELECT ContactID FROM tdContacts WHERE " + sAdrClause+ ") ");
				}
						
			}
			else
			{
				// OnlyContacts 2 keeps only addresses without a matching contact, so no contact
				// column is joined.
				if (iCO == 2)
				{
					sContactField = " 0 AS ContactID ";
					
					sAdrClause = msGetContactClause(oClientInfo,lTargetID,iCM,sContactQuery, bNoDynamic);
					sClause = DataTools.gsClauseAnd(sClause," NOT EXISTS(SELECT ContactID FROM tdContacts WHERE " + sAdrClause+ ") ");
				}
				else
				{
				
					sAdrClause = msGetContactClause(oClientInfo,lTargetID,iCM,sContactQuery, bNoDynamic);
					
					// Methods 2, 4, 5 and 7 join tdContacts and yield one row per matching
					// contact; with a LEFT JOIN an address without contacts still gets a row with
					// ContactID 0.
					if (iCM == 2 || iCM == 4 || iCM == 5 || iCM == 7)
					{
						sContactField = " ISNULL(tdContacts.ContactID,0) AS ContactID ";
						if (iCO == -1)
							sFrom = sFrom + " INNER JOIN tdContacts ON "  + sAdrClause;
						else
							sFrom = sFrom + " LEFT JOIN tdContacts ON "  + sAdrClause;
						
					}
					else
					{
						// The other methods report the lowest matching ContactID per address;
						// OnlyContacts -1 additionally requires that a match exists.
						sContactField = " (SELECT ISNULL(MIN(ContactID),0) FROM tdContacts WHERE " + sAdrClause +") AS ContactID ";
						
						if (iCO == -1)
						{
							if (sClause.bIsNotNullOrEmpty()) sClause = "("+sClause+")";
							
							sClause = DataTools.gsClauseAnd(sClause, " EXISTS(SELECT ContactID FROM tdContacts WHERE " + sAdrClause+ ") ");
							sFrom = sFrom + " INNER JOIN tdContacts ON "  + sAdrClause;
						}
						else
							sFrom = sFrom + " LEFT JOIN tdContacts ON "  + sAdrClause;
					}
					
				}
			}
			
			// These properties are handed to TargetGroupClause event handlers, which may replace
			// Clause, From and ContactField.
			DynamicObject oParams = new DynamicObject();
			
			oParams.set_Prop("Filter", sFilter);
			oParams.set_Prop("Clause", sClause);
			oParams.set_Prop("From", sFrom);
			
			oParams.set_Prop("TargetID",lTargetID);
			oParams.set_Prop("Exclude",DataTypeFunctions.glCInt(bExclude));
			oParams.set_Prop("FilterType", lFilter);
			oParams.set_Prop("Additive", lAdditive);
			oParams.set_Prop("SingleAddress", DataTypeFunctions.glCInt(bSingleAddress));
			oParams.set_Prop("ContactField",sContactField ); 
			
			
			
			
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "CRMMarketing", "TargetGroupClause", "", oParams);
			
			// The values are read back after the event, so handler changes take effect; a missing
			// property yields an empty string.
			sClause = oParams.get_sProp("Clause","");
			sFrom = oParams.get_sProp("From","");
			sContactField = oParams.get_sProp("ContactField","");
			
			// if the  CRM4 Module is not installed, no new adresses are found 
			
			if (!Editions.gbCheckDBEditions(oClientInfo,"CRM4")) sClause = sClause.gsClauseAnd("1=2");
			
		}
    	
    	
    	/// <summary>
    	/// Builds the condition that links tdContacts to tdAddresses and restricts the contacts; it
    	/// is used both in EXISTS subqueries and as a JOIN ON condition.
    	/// </summary>
    	private static string msGetContactClause(ClientInfo oClientInfo,int lTargetID, int lContactMethod, string sFilterClause, bool bNoDynTarget) 
    	{
    		
			string gsContactClause = " tdContacts.AddressID = tdAddresses.AddressID ";
			string sCond;
			
			// Every condition is ANDed; empty parts from the group row are passed to gsClauseAnd
			// as they are read.
			gsContactClause = DataTools.gsClauseAnd(gsContactClause,"tdContacts.InActive=0");
			
			gsContactClause  = DataTools.gsClauseAnd(gsContactClause, sFilterClause);
			
			sCond = DataMethods.gsGetDBValue(oClientInfo,"ContactAttributesClause","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),"",PublicEnums.wfEnumDataSources.wfDataSourceData);
			gsContactClause = DataTools.gsClauseAnd(gsContactClause, sCond);
			
			sCond = DataMethods.gsGetDBValue(oClientInfo,"ContactFilterClause","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),"",PublicEnums.wfEnumDataSources.wfDataSourceData);
			gsContactClause = DataTools.gsClauseAnd(gsContactClause, sCond);
							
			sCond = EntityPermissions.gsGetEntityPermissionClause(oClientInfo,"Contacts");
			gsContactClause = DataTools.gsClauseAnd(gsContactClause,sCond);
			
			
			 
			string sGrps;
			
			int lCRMEventID;
			
			// Unlike the address-level check, this one also matches the contact, so only the
			// contacts who took part qualify.
			lCRMEventID  = DataMethods.glGetDBValue(oClientInfo,"CRMEventID","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),0,PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lCRMEventID != 0)
			{
				int lCRMEventType;
				
				lCRMEventType = DataMethods.glGetDBValue(oClientInfo,"CRMEventType","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),0,PublicEnums.wfEnumDataSources.wfDataSourceData);
				sCond = "EXISTS(SELECT * FROM tdCRMEventParticipants WHERE tdCRMEventParticipants.CRMAddressID=tdAddresses.AddressID "
					+ "  AND tdCRMEventParticipants.CRMContactID=tdContacts.ContactID "  
					+ "  AND tdCRMEventParticipants.CRMEventID=" + lCRMEventID.ToString();
				
				if (lCRMEventType == 0) sCond = sCond + "  AND Participated=-1)";
				else if (lCRMEventType == 1) sCond = sCond + "  AND Participated=0)";
				else sCond = sCond + ")";

				gsContactClause = DataTools.gsClauseAnd(gsContactClause,sCond);
			}

			
			// Methods 1 and 2 keep the main contact only, and 3 and 4 keep the listed contact
			// groups; the even numbers get one row per contact through the join in mGetFilterData.
			if (lContactMethod == 1 || lContactMethod == 2) gsContactClause = DataTools.gsClauseAnd(gsContactClause, "tdContacts.MainContact=-1");
			else if (lContactMethod == 3 || lContactMethod == 4)
			{
				sGrps = DataMethods.gsGetDBValue(oClientInfo,"ContactGroups","tdMarketingTargetGroups","TargetGroupID="+lTargetID.ToString(),"",PublicEnums.wfEnumDataSources.wfDataSourceData);
				// With no contact groups configured, 1=2 makes the condition match no contact,
				// rather than dropping the group restriction.
				if (sGrps.bIsNotNullOrEmpty()) 
				{
					sGrps = DataTools.gsSeparetedStringToSQL(sGrps,";");
					gsContactClause = DataTools.gsClauseAnd(gsContactClause, "tdContacts.ContactGroup IN ("+sGrps+")");
				}
				else gsContactClause = DataTools.gsClauseAnd(gsContactClause,"1=2");
			}
			else if (lContactMethod==7 && !bNoDynTarget)
			{
				// Method 7 takes the contacts stored in tdMarketingTargetGroupContacts, which
				// gbRunDynamicTargetGroups clears before each recalculation; with bNoDynTarget
				// set, no such limit is added.
				gsContactClause = DataTools.gsClauseAnd(gsContactClause,
					"(tdContacts.ContactID IN ("
					+ "SELECT ContactID FROM tdMarketingTargetGroupContacts " 
					+ " WHERE TargetGroupID = " + lTargetID.ToString() + "))");
			}
			
			
			// The trailing space keeps the text apart from whatever the caller appends, such as
			// the closing parenthesis of an EXISTS.
			return gsContactClause + " ";
			
    	}
    	
    	
		/// <summary>
		/// Adds newsletter conditions to a serial mail clause; sTables is only searched for the
		/// text tdContacts, to decide whether contact columns may be referenced.
		/// </summary>
		public static string gsGetSerialMailClause(ClientInfo oClientInfo,
			string sClause, string sTables)
		{
			
			// When the general property SerialMailNoNewsletterFilter is true, the clause is
			// returned unchanged.
			if (!GeneralProperties.gbGetGeneralProperty(oClientInfo,"SerialMailNoNewsletterFilter",false))
			{
				sClause = sClause.gsClauseAnd(" tdAddresses.NoNewsletters = 0 ");
		
				// A NULL value comes from a LEFT JOIN row with no contact, so such rows are kept.
				if (StringFunctions.InStr(-1, sTables, "tdContacts") > 0)
					sClause = sClause.gsClauseAnd( " (tdContacts.NoNewsletters = 0 OR tdContacts.NoNewsletters IS NULL) ");
		
				// With the registration filter property set, registration states 0 and 1 are both
				// accepted, for the address and for a joined contact.
				if (GeneralProperties.gbGetGeneralProperty(oClientInfo,"SerialMailNoNewsletterRegFilter",false))
				{
					sClause = sClause.gsClauseAnd("tdAddresses.NewsletterRegistrationState IN (0,1)" );
					if (StringFunctions.InStr(-1, sTables, "tdContacts") > 0)
						sClause = sClause.gsClauseAnd( "(tdContacts.ContactID IS NULL OR tdContacts.NewsletterRegistrationState IN (0,1))");
					
				}
				else
				{
					// Otherwise state 1 is required: for an address without a contact, on the
					// address; for a contact, on the contact, while the address must be in state 0
					// or 1.
					if (StringFunctions.InStr(-1, sTables, "tdContacts") > 0)
						sClause = sClause.gsClauseAnd( "((tdContacts.ContactID IS NULL AND tdAddresses.NewsletterRegistrationState = 1) "
							+ " OR (tdContacts.NewsletterRegistrationState = 1 AND tdAddresses.NewsletterRegistrationState IN (0,1)))" );
					else
						sClause = sClause.gsClauseAnd( "tdAddresses.NewsletterRegistrationState = 1" );
						
				}
			}
			
			
			return sClause;
			
		}
    	
    	
		/// <summary>
		/// Picks the connector from the additive flag: 0 means AND through gsClauseAnd, any other
		/// value means OR.
		/// </summary>
		private static string msClause(string sClause, string sSubClause, int lAdditive)
		{
			if (lAdditive == 0) return DataTools.gsClauseAnd(sClause, sSubClause);
			else return msClauseOr(sClause,sSubClause);
		}
    	
    	/// <summary>
    	/// Example: "A" and "B" give "A OR B"; if either side is empty, the other is returned as it
    	/// is, and two empty inputs give an empty string. No parentheses are added, so callers wrap
    	/// the result before ANDing onto it.
    	/// </summary>
    	private static string msClauseOr(string sClause, string sSubClause)
		{
			if (sClause.bIsNotNullOrEmpty() && sSubClause.bIsNotNullOrEmpty()) return sClause + " OR " + sSubClause;
			else return sClause + sSubClause;
		}
		
		
		
    }
    
    
}
