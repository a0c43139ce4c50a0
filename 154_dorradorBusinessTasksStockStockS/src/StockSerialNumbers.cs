using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Stock.StockSerialNumbers
{
	/// <summary>
	/// Eine Seriennummer mit ihren Eigenschaften.
	/// </summary>
	public class SerialNumber
	{
		/// <summary>
		/// Collection der Merkmalwerte
		/// </summary>
		private Sys.Tools.Collection mcolNumberInfo;

		/// <summary>
		/// Property für die Collection
		/// </summary>
		public Sys.Tools.Collection colNumberInfo 
		{
			get{return mcolNumberInfo;}
			set{mcolNumberInfo = value;}
		}
		/// <summary>
		/// DIndex in der Seriennummerliste
		/// </summary>
		public int lIndex;
		/// <summary>
		/// ID vom Artikel und Variante
		/// </summary>
		public int lVariantID;
		public int lIdentGroup;
		public int lProductID;

		public bool bSelected;

		public Sys.Tools.Collection colUnique;

		public bool bOverFlow;

		public SerialNumber()
		{
			mcolNumberInfo = new Sys.Tools.Collection();
		}

		#region Allgemeine Methoden

		/// <summary>
		/// Erzeugt eine Seriennummer mit Anderen Merkmalwert
		/// </summary>
		/// <remarks>
		/// Versucht für jedes Merkmal den  Nachfolger zu finden in der Maske
		/// </remarks>
		public SerialNumber oNext(ClientInfo oClientInfo, int lNewIndex)
		{
			string[] sTare; 
			string sMask;
			string sValue;
            SerialNumber oNew;

            oNew = new SerialNumber();
            oNew.lVariantID = this.lVariantID;
            oNew.lProductID = this.lProductID;
            oNew.lIndex = lNewIndex;

			foreach(string sDim in mcolNumberInfo)
			{
				sTare = sDim.Split(';');

				// Each dimension has its own format mask, so dimensions are raised independently
				// of each other.
				sMask = DataMethods.gsGetDBValue( oClientInfo, "DimensionFormat", "tdDimensions", "DimensionID=" + DataTypeFunctions.glCInt(sTare[0]), "", PublicEnums.wfEnumDataSources.wfDataSourceData );

				sValue = gsIncrValue(oClientInfo, sTare[1], sMask);

				oNew.mbSetSerialNumber(DataTypeFunctions.glCInt(sTare[0]), sValue );
			}

			return oNew;
		}

		/// <summary>
		///  Setzt einen Wert für eine Dimension der Seriennummer
		/// </summary>
		public bool mbSetSerialNumber( int lDimension, string sNumber)
		{
			try{mcolNumberInfo.Remove("ID" + lDimension.ToString());}
			catch{}

			mcolNumberInfo.Add(lDimension.ToString() + ";" + sNumber, "ID" + lDimension.ToString(), -1, -1);
			return true;
		}

		/// <summary>
		/// Trägt die Werte in die Tabelle tdSerialNumbers ein
		/// </summary>
		public int mlInsertSerialNumber(ClientInfo oClientInfo)
		{
			try
			{
				// Wenn keine Werte vorhanden -> nichts anlegen
				if (this.mcolNumberInfo.Count() == 0)
					return 0;

				// Each entry of mcolNumberInfo has the form "dimensionID;value", so sIdent[0] is
				// the dimension and sIdent[1] the value.
				string sSQLTemplate ="Insert tdSerialNumbers(VariantID,ProductID,IdentGroup,DimensionID,SerialNumber) VALUES($1$,$2$,$3$,$4$,$5$)";
				string sSQL;
				string[] sIdent;

				// Wenn noch nicht SerialGrup angegeben träge utniquie Werte ein
				if (this.lIdentGroup == 0)
				{
					string sWhere;
					bool bUnique;

					foreach (string sDim in mcolNumberInfo)
					{
						sIdent = sDim.Split(';');
						// When a dimension is unique across all products, a match is searched in
						// every product. Otherwise it is searched only within this product and
						// variant.
						bUnique = DataMethods.gbGetDBValue(oClientInfo, "DimensionUniqueAllProducts", "tdDimensions", "DimensionID=" + sIdent[0], false, PublicEnums.wfEnumDataSources.wfDataSourceData);

						if (bUnique)
							sWhere = " DimensionID=" + sIdent[0] + " And SerialNumber=" + DataTools.gsStr2Sql(sIdent[1]);
						else
							sWhere = " ProductID=" + this.lProductID + " And VariantID=" + this.lVariantID + " And DimensionID=" + sIdent[0] + " And SerialNumber=" + DataTools.gsStr2Sql(sIdent[1]);

						this.lIdentGroup = DataMethods.glGetDBValue(oClientInfo, "IdentGroup", "tdSerialNumbers", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

						if (lIdentGroup > 0)
						{
							// In diesem fall, Häacken setzen egal, was passiert ist, die Nummer wird verwendet
							bSelected = true;
							break;
						}
					}
				}

				// New IdentGroup
				if (this.lIdentGroup == 0)
				{
					this.lIdentGroup = RecordID.glGetNextRecordIndexID(oClientInfo, "tdSerialNumbers", this.lProductID );
				}
				else
				{
					// IdentGroup gefunden
					if(bSelected)
					{
						// Gafunden und Häkcehn -> Verwenden
						if (lIdentGroup > 0)
							return lIdentGroup;
						else
							return (-1) * lIdentGroup;
					}
					else
					{
						// Gefunden aber nicht Haken -> nur gefundene anzeigen		
						if (lIdentGroup > 0)
							return (-1) * lIdentGroup;
						else
							return lIdentGroup;
					}
				}

				// One row is written per dimension, and every row shares the same IdentGroup. If
				// one insert fails, the method returns 0, and rows already written in this loop
				// stay in the table.
				foreach(string sDim in mcolNumberInfo)
				{
					sIdent = sDim.Split(';');
					sSQL = sSQLTemplate.Replace("$1$", lVariantID.ToString());
					sSQL = sSQL.Replace("$2$", lProductID.ToString());
					sSQL = sSQL.Replace("$3$", this.lIdentGroup.ToString());
					sSQL = sSQL.Replace("$4$", sIdent[0]);
					sSQL = sSQL.Replace("$5$", DataTools.gsStr2Sql(sIdent[1]));

					if (DataMethods2.glDBExecute(oClientInfo, sSQL) != 1)
					{
						return 0;
					}

					DynamicObject oArgs = new DynamicObject();

					oArgs.set_Prop("IdentGroup", this.lIdentGroup);
					oArgs.set_Prop("ProductID", this.lProductID);
					oArgs.set_Prop("VariantID", this.lVariantID);
					oArgs.set_Prop("DimensionID", DataTypeFunctions.glCInt(sIdent[0]));
					oArgs.set_Prop("SerialNumber", sIdent[1]);

					string sMessage = "";
					// A failed after-event only logs its message. The row is kept and the loop
					// goes on.
					if( ! SysEvents.gbRaiseAfterEventObject(oClientInfo, "SerialNumber", "Create", "", oArgs, ref sMessage) )
					{
						if( sMessage.bIsNotNullOrEmpty())
							oClientInfo.LogSysEvent(sMessage);
					}
				}

				return this.lIdentGroup;
			}
			catch
			{
				// Any exception, the database ones included, reports 0, which is the same result
				// as "nothing created".
				return 0;
			}
		}


		/// <summary>
		/// Setze die Seriennummer hoch
		/// </summary>
		public string gsIncrValue(ClientInfo oclientinfo, string sValue, string sMask)
		{
            int i;
			int lNukleus;
			int j;
			string sMaskSign;
			char cValue;
			string sNewValue="";

			try
			{
				//sMask steht immer für das letzte Zeichen der Maske
				lNukleus = sMask.Length - 1;			//Länge der Maske
				sNewValue = "";						//Rückgabewert
				j = sValue.Length - 1;				//Letzter Index
				bOverFlow = true;					//OverFlow
				char[] sMaskCharacters = sMask.ToCharArray();		//Aufsplittung der Maske in einzelne Zeichen
				char[] sValueCharacters = sValue.ToCharArray();	//Aufsplittung der Serialnummer in einzelne Zeichen

				// In integer mode, the digits at the end of the value are raised as one number,
				// and the mask is ignored when such digits exist. "AB0099" becomes "AB0100"
				// because zero padding keeps the length. "999" becomes "1000", so the value may
				// grow.
				bool bAsInteger = GeneralProperties.gbGetGeneralProperty(oclientinfo, "CreateNewSerialNumbersAsInteger", false, 0, 0);

                if (bAsInteger)
                {
                    //hier werden direkt die in der Seriennr enthaltenen Zahlen hochgezaehlt

                    string sSerial = "";
                    int lIndex = -1;
                    for (i = j; i >= 0; i--)
                    {                        
                        cValue = sValueCharacters[i];

                        if (mbIsNumeric(cValue))
                        {
                            sSerial = cValue.ToString() + sSerial;
                        }
                        else
                        {
                            // lIndex stays -1 when the whole value is digits, and then Left(...,
                            // 0) adds no prefix.
                            lIndex = i;
                            break;
                        }
                    }
                    //sehe Seriennr als nummerisch falls vorhanden
                    if (sSerial.bIsNotNullOrEmpty())
                    {                        
                        int lLen = StringFunctions.Len(sSerial);
                        sSerial = (DataTypeFunctions.glCLong(sSerial) + 1).ToString();
                        if(StringFunctions.Len(sSerial) < lLen)
                            sSerial = StringFunctions.Right("000000000000000000000000" + sSerial, lLen);
                            
                        return StringFunctions.Left(sValue, lIndex+1) + sSerial;
                    }                        
                }

				//Durchlaufe den String der Maske von Hinten nach Vorne
				for (i = lNukleus; i >= 0; i += -1)
				{
					//Maskenzeichen
					sMaskSign = sMaskCharacters[i].ToString();

					//Sonderfall: Wenn der Index der Schleife groesser als die Stringlaenge ist, weise der Variable 'NewSign'
					//            ein LeerZeichen zu.
					if (i > j && sMaskSign == "*")
					{
						cValue = '\0';
						j++;
					}
					else
					{
						//Wenn der Index innerhalb der Stringlaenge ist, weise der Variable b das aktuelle Zeichen
						//zu, ansonsten weise der Variable ein Leerzeichen zu.
						if (j >= 0)
							cValue = sValueCharacters[j];
						else
							cValue = '\0';
					}

					//Man holt sich immer das letzte Zeichen vom Maskenstring
					switch(sMaskSign)
					{
						case "#":
							j--;

                            // sNewValue must not be empty here. Without that check, the rightmost
                            // position would be copied instead of raised, because bOverFlow is
                            // true only at the start.
                            if (bOverFlow == false && sNewValue.bIsNotNullOrEmpty())
                            {
                                if (cValue != '\0')
                                    sNewValue = cValue.ToString() + sNewValue;
                                else
                                    sNewValue = "0" + sNewValue;
                            }
                            else
                                sNewValue = msIncrNumeric(cValue, true) + sNewValue;

                            break;

						case "~":
							j--;

                            if (bOverFlow == false && sNewValue.bIsNotNullOrEmpty())
                            {                                
                                if (cValue != '\0')
                                    sNewValue = cValue.ToString() + sNewValue;
                            }
                            else if (bAsInteger)
                                sNewValue = msIncrNumeric(cValue, true) + sNewValue;
                            else
                                sNewValue = msIncrChar(cValue) + sNewValue;
							break;

						case "°":
							j--;

                            if (bOverFlow == false && sNewValue.bIsNotNullOrEmpty())
                            {                                
                                if (cValue != '\0')
                                    sNewValue = cValue.ToString() + sNewValue;
                            }
                            else
                                sNewValue = msIncrCharSmall(cValue).ToString() + sNewValue;
							break;

						case "@":
							j--;

                            if (bOverFlow == false && sNewValue.bIsNotNullOrEmpty())
                            {
                                if (cValue != '\0')
                                    sNewValue = cValue.ToString() + sNewValue;
                            }
                            else
                                sNewValue = msIncrCharLarge(cValue).ToString() + sNewValue;
							break;

						case "*":
							j--;

							if (bOverFlow == false && sNewValue.bIsNotNullOrEmpty())
                            {
                                if (cValue != '\0')
                                    sNewValue = cValue.ToString() + sNewValue;
                            }
                            else if (bAsInteger)
                                sNewValue = msIncrNumeric(cValue, true) + sNewValue;
                            else
                                sNewValue = msIncrChar(cValue) + sNewValue;
                            break;

						// Literal mask characters are copied from the mask, not from the value.
						// They still use up one value character so that the positions stay
						// aligned.
						default:
							sNewValue = sMaskSign + sNewValue;
							j--;
							break;
					}
				}
			}
			catch (Exception exc)
			{
				oclientinfo.LogSysEvent( "Fehler bei Seriennummer - gsIncrValue:" + exc.Message );
			}

			//sehe Seriennr als nummerisch falls vorhanden wenn alle leer
			if (sValue.bIsNullOrEmpty() && sNewValue.bIsNullOrEmpty())
			{
				string sFirstSignMask = sMask.gsLeft(1);

				if (sFirstSignMask == "~" || sFirstSignMask == "#" || sFirstSignMask == "*" )
					sNewValue = "1";
				else if (sFirstSignMask == "@")
					sNewValue = "A";
				else if (sFirstSignMask == "°")
					sNewValue = "a";

			}

			return sNewValue;
		}


		/// <summary>
		/// Überprüft ob das gegebene Zeichen eine Zahl ist
		/// </summary>
		/// <param name="cCurrentChar">Das zu prüfende Zeichen</param>
		private bool mbIsNumeric(char cCurrentChar)
		{
			return Char.IsNumber(cCurrentChar);
		}

		/// <summary>
		/// Überprüft ob das gegebene Zeichen ein kleiner Buchstabe ist.
		/// </summary>
		/// <param name="cCurrentChar">Das zu prüfende Zeichen</param>
		private bool mbIsAlphaSmall(char cCurrentChar)
		{
			return Char.IsLower(cCurrentChar);
		}

		/// <summary>
		/// Überprüft ob das gegebene Zeichen ein großer Buchstabe ist.
		/// </summary>
		/// <param name="cCurrentChar">Das zu prüfende Zeichen</param>
		private bool mbIsAlphaLarge(char cCurrentChar)
		{
			return Char.IsUpper(cCurrentChar);
		}


		/// <summary>
		/// Überprüft ob das gegebene Zeichen ein Buchstabe ist oder eine Zahl.  
		/// </summary>
		/// <param name="cCurrentChar">Das zu prüfende Zeichen</param>
		private bool mbIsAlpha(char cCurrentChar)
		{
			if (mbIsAlphaSmall(cCurrentChar) || mbIsAlphaLarge(cCurrentChar) || mbIsNumeric(cCurrentChar))
				return true;
			else    
				return false;
		}

		/// <summary>
		/// Tueckt einen Zahlen hoch
		/// </summary>
		/// <param name="cCurrentChar">Das zu erhöhende Zeichen</param>
		private string msIncrNumeric(char cCurrentChar, bool bNumericMasc)
		{
			int lNewChar;
			string sString = cCurrentChar.ToString();
			lNewChar = DataTypeFunctions.glCInt(sString);

			if( lNewChar < 9 )
			{
				bOverFlow = false;
				lNewChar++;
				return DataTypeFunctions.gsCStr( lNewChar);
			}
			else
			{
				bOverFlow = true;
                if (bNumericMasc)
                    return "0";
                else
                    return "";
			}

		}

		/// <summary>
		/// Tueckt einen Kleinbuchstaben hoch
		/// </summary>
		/// <param name="cCurrentChar">Das zu erhöhende Zeichen</param>
		private char msIncrCharSmall(char cCurrentChar)
		{
			int lNewChar;
			cCurrentChar = Char.ToLower(cCurrentChar);
			lNewChar = DataTypeFunctions.glCInt(StringFunctions.Asc(cCurrentChar));

			if(lNewChar  >= StringFunctions.Asc('a') && lNewChar  < StringFunctions.Asc('z') )
			{
				bOverFlow = false;
				lNewChar++;

			}
			else if( lNewChar  == StringFunctions.Asc('z') )
			{
				bOverFlow = true;
				lNewChar = StringFunctions.Asc('a');	
			}
			else
			{
				bOverFlow = false;
				lNewChar = StringFunctions.Asc('a');
			}

			return DataTypeFunctions.gsCStr(StringFunctions.Chr(lNewChar)).ToCharArray()[0];
		}

		/// <summary>
		/// Tuekt einen Grossbuchstaben hoch
		/// </summary>
		/// <param name="cCurrentChar">Das zu erhöhende Zeichen</param>
		private char msIncrCharLarge(char cCurrentChar)
		{
			int lNewChar;
			cCurrentChar = Char.ToUpper(cCurrentChar);
			lNewChar = DataTypeFunctions.glCInt(StringFunctions.Asc(cCurrentChar));

			if(lNewChar  >= StringFunctions.Asc('A') && lNewChar  < StringFunctions.Asc('Z') )
			{
				bOverFlow = false;
				lNewChar++;

			}
			else if( lNewChar  == StringFunctions.Asc('Z') )
			{
				bOverFlow = true;
				lNewChar = StringFunctions.Asc('A');	
			}
			else
			{
				bOverFlow = false;
				lNewChar = StringFunctions.Asc('A');
			}

			return DataTypeFunctions.gsCStr(StringFunctions.Chr(lNewChar)).ToCharArray()[0];
		}

		/// <summary>
		/// Normale Inkriementierung
		/// </summary>
		private string msIncrChar(char cCurrentChar)
		{
			string sNextValue = "";

			//Überprüft ob es sich um eine Zahl handelt
			if (mbIsNumeric(cCurrentChar))
				//Inkrementiert eine Zahl
			{
				sNextValue = msIncrNumeric(cCurrentChar, true);
				if (bOverFlow)	
				{
					sNextValue = "a";
					bOverFlow = false;
				}
			}
			else if(mbIsAlphaSmall(cCurrentChar))
				//Inkrementiert Kleinbuchstaben
			{
				sNextValue = msIncrCharSmall(cCurrentChar).ToString();
				if (bOverFlow)	
				{
					sNextValue = "0";
					bOverFlow = true;
				}
				else
					bOverFlow = false;
			}
			else if(mbIsAlphaLarge(cCurrentChar))
				//Inkrementiert Grossbuchstaben
			{
				sNextValue = msIncrCharLarge(cCurrentChar).ToString();
				if (bOverFlow)	
				{
					sNextValue = "0";
					bOverFlow = true;
				}
				else
					bOverFlow = false;
			}

			return sNextValue;
		}
		#endregion
	}
	/// <summary>
	/// Erzeugt alle notwendigen Seriennummen
	/// </summary>
    public class SerialNumbers
    {
        /// <summary>
		/// Collection der Seriennummern
		/// </summary>
		public Sys.Tools.Collection mcolNumbers;

		/// <summary>
		/// Property für die Collection
		/// </summary>
		public Sys.Tools.Collection colNumbers 
		{
			get{return mcolNumbers;}
			set{mcolNumbers = value;}
		}

		public SerialNumbers()
		{
			mcolNumbers = new Sys.Tools.Collection();
		}

	
		#region moetrhod

		/// <summary>
		/// Erzeugt alle möglichen Kombinationen von Merkmalwerter
		/// </summary>
        public string sCreateNewNumbers(ClientInfo oClientInfo, string sSerialnumbers, int lProductID, int lVariantID)
		{
			return sCreateNewNumbers(oClientInfo, sSerialnumbers, lProductID, lVariantID, 1);
		}

		/// <summary>
		/// Erzeugt alle möglichen Kombinationen von Merkmalwerter
		/// </summary>
		/// <param name="lQuantity">Die geforderte Menge an neuen Einträgen in der Tabelle Serialnumbers</param>
        public string sCreateNewNumbers(ClientInfo oClientInfo, string sSerialnumbers, int lProductID, int lVariantID, int lQuantity)
		{
			Sys.Xml.XmlDocument oXML= new Sys.Xml.XmlDocument();
			string[] sIndexes;
			oXML.loadXML( sSerialnumbers );
			int i=0;
            SerialNumber oMaster = null;
			foreach( Sys.Xml.XmlNode oDPXMLNode in oXML.selectNodes("//SerialNumbers/SerialNumber"))
            {               
				i++;
				//Hier wird nur das letze geholt
				foreach(Sys.Xml.XmlNode oChildNode in oDPXMLNode.childNodes() )
				{
					sIndexes = oChildNode.nodeName.Split('_');	
					if( sIndexes[0]=="Dim" )
					{				
						oMaster = moGetSerialNumber(i);
                        oMaster.lProductID = lProductID;
						oMaster.lVariantID = lVariantID;
						oMaster.mbSetSerialNumber(DataTypeFunctions.glCInt(sIndexes[1]), oChildNode.text);
					} 
				}// Over ValueNodes
                // oMaster is kept from the previous node, so a node without Dim_ children makes
                // further numbers from the previous node's number.
                if (oMaster != null)
                {
                    for (int j = 1; j <= lQuantity - 1; j++)
                    {
                        i++;
                        oMaster = oMaster.oNext(oClientInfo, i);
                        mcolNumbers.Add(oMaster, "ID" + oMaster.lIndex.ToString(), -1, -1);
                    }
                }



			}// Over Serialnumbers einzelnen Zeilen
			

			return msInsertNumbers( oClientInfo);
		}


        /// <summary>
        /// Dialog fields are named txtDimension_&lt;row&gt;_&lt;dimensionID&gt;.
        /// txtIdent_&lt;row&gt; holds an already chosen group ("0" or empty means none), and
        /// chkIdent_&lt;row&gt; holds its tick. A missing tick node counts as not ticked.
        /// </summary>
        public string sCreateNewNumbers(ClientInfo oClientInfo, Sys.Xml.XmlDocument oXML, int lProductID, int lVariantID)
        {
            string[] sIndexes;
            SerialNumber oMaster;

            Sys.Xml.XmlNode oDPXMLNode = oXML.selectSingleNode("//DlgParams");
            Sys.Xml.XmlNode oValueNode;
            Sys.Xml.XmlNode oCheckNode;

            //Diemnsionsindex holen
            foreach (Sys.Xml.XmlNode oChildNode in oDPXMLNode.childNodes())
            {
                sIndexes = oChildNode.nodeName.Split('_');
                if (sIndexes[0] == "txtDimension")
                {
                    oMaster = moGetSerialNumber(Convert.ToInt32(sIndexes[1]));
                    oMaster.lProductID = lProductID;
                    oMaster.lVariantID = lVariantID;
                    
                    oValueNode = oXML.selectSingleNode("//txtIdent_" + sIndexes[1]);
                    if (oValueNode.text != "0" && oValueNode.text.bIsNotNullOrEmpty())
                    {
                        oMaster.lIdentGroup = DataTypeFunctions.glCInt(oValueNode.text);

                        //Häkcen
                        oCheckNode = oXML.selectSingleNode("//chkIdent_" + sIndexes[1]);

                        if (oCheckNode == null)
                            oMaster.bSelected = false;
                        else
                            oMaster.bSelected = DataTypeFunctions.gbCBool(oCheckNode.text);

                        oCheckNode = null;
                    }

                    // Empty fields leave that dimension unset. A row with no values at all makes
                    // mlInsertSerialNumber return 0.
                    if (oChildNode.text.bIsNotNullOrEmpty())
                    {
                        if( !oMaster.mbSetSerialNumber(DataTypeFunctions.glCInt(sIndexes[2]), oChildNode.text) )
                            return "";
                    }

                }
                
            } // Over ValueNodes



            return msInsertNumbers(oClientInfo);
        }


		/// <summary>
		///  Lösche nicht verwendete Nummern in der Tabelle
		/// </summary>
        public bool bDeleteUnUsed( ClientInfo oClientInfo, int lProductID )
		{
			try
			{
                DataMethods2.glDBDelete(oClientInfo, "tdSerialNumbers", "IsUsed=0 AND ProductID=" + lProductID);
				return true;
			}
			catch
			{
				return false;
			}

		}

		/// <summary>
		/// InsertRoutine
		/// </summary>
		private string msInsertNumbers(ClientInfo oClientInfo)
		{
			string sReturn = "";
            string sMessage = "";

            DynamicObject oArgs= new DynamicObject();
            oArgs.set_Prop("Serialnumbers", this);
            oArgs.set_Prop("NewIDs", "<EMPTY>");

            if( !SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SerialNumbers", "Create", "", this, ref sMessage) )
            {
                oClientInfo.oErrors.bAdd(0, sMessage, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                oClientInfo.LogSysEvent("Error SysEvent:" + sMessage);
                return "";
            }


 
            string sNewIDs = oArgs.get_sProp("NewIDs","");
            //Dispatchmessage wurde abgearbeitet
            if (sNewIDs != "<EMPTY>")
            {
                return sNewIDs;
            }




			foreach(SerialNumber oSerialnumber in mcolNumbers)
			{
                if (sReturn.bIsNotNullOrEmpty())
                    sReturn += ";";

				sReturn += oSerialnumber.mlInsertSerialNumber(oClientInfo).ToString(); 
			}
			return sReturn;
		}

		/// <summary>
		/// Returns the entry with key "ID"+lIndex, or creates and adds one. A lookup of a missing
		/// key throws inside the collection, and that is caught and treated as not found.
		/// </summary>
		private SerialNumber moGetSerialNumber(int lIndex)
		{
            SerialNumber oSerialNumber=null;
			try
			{
				oSerialNumber = (SerialNumber)mcolNumbers["ID" + lIndex.ToString()];
			}
			catch{}

			if (oSerialNumber == null)
			{
				oSerialNumber = new SerialNumber();
				oSerialNumber.lIndex = lIndex;

				try
				{
					mcolNumbers.Add(oSerialNumber, "ID" + oSerialNumber.lIndex.ToString(), -1, -1);
				}
				catch{}
			}

			return oSerialNumber;
		}
		#endregion
	}
}
