/*
 * Holds the filters and posting settings of one debit advice proposal, read from a form-style XML
 * string that is either passed in directly or loaded from the ProposalParams column of a batch
 * row. Each property setter marks the object valid, and InitValues marks it invalid only when
 * reading the XML throws. The batch constructor sets valid before loading, so an empty stored
 * value gives a valid object with default values. bSave writes values as XML into the client value
 * DebitAdviceProposalParams.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{

	public class DebitAdviceProposalParams
	{
		/// <summary>
		/// False only for an object made with the empty constructor and no property set, or after
		/// InitValues caught an exception.
		/// </summary>
		public bool bValid
		{
			get { return mbValid; }
		}

		public string sCustomerFrom
		{
			get { return msCustomerFrom; }
			set
			{
				mbValid = true;
				msCustomerFrom = value;
			}
		}

		public decimal cMaxAmount
		{
			get { return mcMaxAmount; }
			set
			{
				mbValid = true;
				mcMaxAmount = value;
			}
		}

		public string sCustomerTo
		{
			get { return msCustomerTo; }
			set
			{
				mbValid = true;
				msCustomerTo = value;
			}
		}

		public string sCustomerGroup
		{
			get { return msCustomerGroup; }
			set
			{
				mbValid = true;
				msCustomerGroup = value;
			}
		}

		public bool bSubGroups
		{
			get { return mbSubGroups; }
			set
			{
				mbValid = true;
				mbSubGroups = value;
			}
		}

		public string sCollectionType
		{
			get { return msCollectionType; }
			set
			{
				mbValid = true;
				msCollectionType = value;
			}
		}

		public int lBankAccountID
		{
			get { return mlBankAccountID; }
			set
			{
				mbValid = true;
				mlBankAccountID = value;
			}
		}

		public string sCurrUnit
		{
			get { return msCurrUnit; }
			set
			{
				mbValid = true;
				msCurrUnit = value;
			}
		}

		public System.DateTime dtBookingDate
		{
			get { return mdtBookingDate; }
			set
			{
				mbValid = true;
				mdtBookingDate = value;
			}
		}

		public System.DateTime dtDueDate
		{
			get { return mdtDueDate; }
			set
			{
				mbValid = true;
				mdtDueDate = value;
			}
		}

		/// <summary>
		/// Stays default(DateTime) when txtDueToDate is absent, and bGetItemList then uses
		/// dtDueDate as the cutoff.
		/// </summary>
		private System.DateTime mdtDueToDate;

		public System.DateTime dtDueToDate
		{
			get { return mdtDueToDate; }
			set
			{
				mbValid = true;
				mdtDueToDate = value;
			}
		}

		public string sBookingText
		{
			get { return msBookingText; }
			set
			{
				mbValid = true;
				msBookingText = value;
			}
		}

		public string sDebitAdviceDesc
		{
			get { return msDebitAdviceDesc; }
			set
			{
				mbValid = true;
				msDebitAdviceDesc = value;
			}
		}

		public bool bAllDivisions
		{
			get { return mbAllDivisions; }
			set
			{
				mbValid = true;
				mbAllDivisions = value;
			}
		}


		public int lSEPAAdviceType
		{
			get { return mlSEPAAdviceType; }
			set
			{
				mbValid = true;
				mlSEPAAdviceType = value;
			}
		}

		public int lSEPASequenceType
		{
			get { return mlSEPASequenceType; }
			set
			{
				mbValid = true;
				mlSEPASequenceType = value;
			}
		}

		private bool mbValid = false;
		private string msCustomerFrom = "";
		private string msCustomerTo = "";
		private string msCustomerGroup = "";
		private bool mbSubGroups = false;
		private string msCollectionType = "";
		private string msCurrUnit = "";
		private System.DateTime mdtBookingDate = default(System.DateTime);
		/// <summary>
		/// Stays default(DateTime) when txtDueDate is absent; bGetItemList checks it with gbDate
		/// before building any date filter.
		/// </summary>
		private System.DateTime mdtDueDate = default(System.DateTime);
		private string msBookingText = "";
		private string msDebitAdviceDesc = "";
		private bool mbAllDivisions = false;
		/// <summary>
		/// Advice type 0 skips the SEPAAdviceType filter in the proposal query; 1 and every other
		/// value add one.
		/// </summary>
		private int mlSEPAAdviceType = 0;
		/// <summary>
		/// -1 means no sequence type; the query adds a SEPASequenceType condition only for values
		/// above -1.
		/// </summary>
		private int mlSEPASequenceType = -1;
		/// <summary>
		/// 0 means no maximum, since the running batch limit is seeded and checked only when this
		/// is nonzero.
		/// </summary>
		private decimal mcMaxAmount = default(decimal);
		private int mlBankAccountID = 0;


		/// <summary>
		/// Overwrites any earlier value under that key and returns true.
		/// </summary>
		public bool bSave(ClientInfo oClientInfo)
		{
			DynamicObject oDO = new DynamicObject();
			oDO.set_Prop("CustomerFromExt", sCustomerFrom);
			oDO.set_Prop("CustomerToExt", sCustomerTo);
			oDO.set_Prop("CustomerGroup", sCustomerGroup);
			oDO.set_Prop("SubGroups", bSubGroups);
			oDO.set_Prop("CurrUnit", sCurrUnit);
			oDO.set_Prop("BookingDate", dtBookingDate);
			oDO.set_Prop("DueDate", dtDueDate);
			oDO.set_Prop("BookingText", sBookingText);
			oDO.set_Prop("DebitAdviceDesc", sDebitAdviceDesc);
			oDO.set_Prop("CollectionType", sCollectionType);
			oDO.set_Prop("AllDivisions", bAllDivisions);
			oDO.set_Prop("SEPAAdviceType", lSEPAAdviceType);
			oDO.set_Prop("SEPASequenceType", lSEPASequenceType);
			oDO.set_Prop("MaxAmount", cMaxAmount);

			string sXML = DynamicObjectTools.gsXml(oDO);
			ClientValues.gbSetClientValue(oClientInfo, "DebitAdviceProposalParams", sXML);
			return true;
		}

		public DebitAdviceProposalParams()
		{
		}

		/// <summary>
		/// Loads the parameters stored with a batch; a missing or empty ProposalParams value leaves
		/// every default and still counts as valid.
		/// </summary>
		public DebitAdviceProposalParams(ClientInfo oClientInfo, int lBatchID)
		{
			string sParams = DataMethods.gsGetDBValue(oClientInfo, "ProposalParams", "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString());
			mbValid = true;
			if (sParams.Length > 0)
				InitValues(oClientInfo, sParams);
		}

		/// <summary>
		/// Validity depends only on InitValues, so a string whose tags are all missing still gives
		/// a valid object with default values.
		/// </summary>
		public DebitAdviceProposalParams(ClientInfo oClientInfo, string sParams)
		{
			InitValues(oClientInfo, sParams);
		}

		/// <summary>
		/// A field set before an exception keeps its new value even though the object ends up
		/// marked invalid.
		/// </summary>
		private void InitValues(ClientInfo oClientInfo, string sParams)
		{
			try
			{
				mbValid = true;
				msCustomerFrom = XmlFunctions.gsGetXMLText(sParams, "//txtCustomerFromExt", "");
				msCustomerTo = XmlFunctions.gsGetXMLText(sParams, "//txtCustomerToExt", "");
				msCustomerGroup = XmlFunctions.gsGetXMLText(sParams, "//cboCustomerGroup", "");
				// A checkbox counts as set only when its text is exactly "-1".
				mbSubGroups = XmlFunctions.gsGetXMLText(sParams, "//chkSubGroups", "") == "-1";
				msCurrUnit = XmlFunctions.gsGetXMLText(sParams, "//cboCurrUnit", "");
				msCollectionType = XmlFunctions.gsGetXMLText(sParams, "//cboCollectionType", "");
				string sDateStr = XmlFunctions.gsGetXMLText(sParams, "//txtBookingDate", "");
				// Date, amount and sequence fields are converted only when their text is
				// non-empty, so an absent tag keeps the default, which is -1 for the sequence
				// type.
				if (sDateStr.bIsNotNullOrEmpty())
					mdtBookingDate = DataTypeFunctions.gdtCDate(sDateStr);
				sDateStr = XmlFunctions.gsGetXMLText(sParams, "//txtDueDate", "");
				if (sDateStr.bIsNotNullOrEmpty())
					mdtDueDate = DataTypeFunctions.gdtCDate(sDateStr);
				sDateStr = XmlFunctions.gsGetXMLText(sParams, "//txtDueToDate", "");
				if (sDateStr.bIsNotNullOrEmpty())
					mdtDueToDate = DataTypeFunctions.gdtCDate(sDateStr);
				// sDateStr is reused here for the maximum amount.
				sDateStr = XmlFunctions.gsGetXMLText(sParams, "//txtMaxAmount", "");
				if (sDateStr.bIsNotNullOrEmpty())
					mcMaxAmount = DataTypeFunctions.gcCCur(sDateStr);
				msBookingText = XmlFunctions.gsGetXMLText(sParams, "//txtBookingText", "");
				msDebitAdviceDesc = XmlFunctions.gsGetXMLText(sParams, "//txtDebitAdviceDesc", "");
				mbAllDivisions = XmlFunctions.gsGetXMLText(sParams, "//chkAllDivisions", "") == "-1";
				// The advice type is converted even when empty, unlike the guarded fields above.
				mlSEPAAdviceType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//cboSEPAAdviceType", ""));
				sDateStr = XmlFunctions.gsGetXMLText(sParams, "//cboSEPASequenceType", "");
				if (sDateStr.bIsNotNullOrEmpty())
					mlSEPASequenceType = DataTypeFunctions.glCInt(sDateStr);
			}
			catch
			{
				mbValid = false;
			}
		}
	}
}
