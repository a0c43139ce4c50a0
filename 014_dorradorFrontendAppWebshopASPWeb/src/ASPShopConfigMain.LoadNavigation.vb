' Builds the XML sections of a shop configuration dialog. Each function here takes the
' XmlDocument, a parent node and the shop item. It appends a named section element with a
' "DlgParams" child, then fills that child with one element per dialog control. The text of those
' elements comes from shop properties, rows of tdWebShopEntitySites, or an ASPShopConfigInfo
' loaded for one entity number. Background and font elements come from the shared mSetBackground
' and mSetFontInfo helpers, and the navigation sections hand each slot to mbGetNavigationInfo.
' Every function except mbGetNavigationInfo ends by returning True; mbGetNavigationInfo logs any
' exception and returns False, and its callers here ignore that result.
Option Strict Off
Option Explicit On

Imports System.Web
Imports dorrador.BusinessTasks.Data
Imports dorrador.BusinessTasks.Main
Imports dorrador.BusinessTasks.Products
Imports dorrador.BusinessTasks.Texts
Imports dorrador.FrontendTasks.Webshop.ASPWebshop
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Xml

Partial Public Class ASPShopConfigMain

#Region " Private Mehtods "

	''' <summary>
	''' Fills the ExternalSites section by walking one recordset cursor in step with fixed slot
	''' numbers: first 1–60, then 1000–1015. For each slot, if the current row's WebEntity equals
	''' the slot, the row's SiteIDLinkList and SiteIDDetail are written and the cursor advances;
	''' otherwise both elements get gsCStr(0). Example: rows with WebEntity 3 and 1002 give zeros
	''' for slots 1 and 2, values for slot 3, zeros for 4–60 and 1000–1001, and values for 1002.
	''' </summary>
	Private Function mbGetExternalSites(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

		Dim Row As Integer
		Dim oSubNode As XmlNode
		Dim oExternalSite As XmlNode
		Dim oLinkNode As XmlNode
		Dim oDetailNode As XmlNode

		oExternalSite = oXML.createElement("ExternalSites")
		oRoot.appendChild(oExternalSite)

		oSubNode = oXML.createElement("DlgParams")
		oExternalSite.appendChild(oSubNode)

		' The slot walk below needs these rows in ascending WebEntity order with one row per slot
		' number. A row whose WebEntity matches no remaining slot, such as a duplicate or a value
		' from 61 to 999, is never consumed, so every later slot gets zeros.
		Dim oRecLinks As Recordset = grsGetDBRecordset(oShopItem.oClientInfo, _
													   "*", _
													   "tdWebShopEntitySites", _
													   "ShopID=" & oShopItem.lShopID, , _
													   "WebEntity", _
													   wfEnumDataSources.wfDataSourceData)

		For Row = 1 To 60
			oLinkNode = oXML.createElement("cboExternalLinkList" & Row)
			oDetailNode = oXML.createElement("cboExternaldetail" & Row)

			If Not oRecLinks.EOF Then
				If oRecLinks("WebEntity").lValue = Row Then
					oLinkNode.text = oRecLinks.Fields("SiteIDLinkList").sValue
					oDetailNode.text = oRecLinks.Fields("SiteIDDetail").sValue

					If Not oRecLinks.EOF Then
						oRecLinks.MoveNext() 'zeigt auf naechsten datensatz
					End If

				Else
					oLinkNode.text = gsCStr(0)
					oDetailNode.text = gsCStr(0)
				End If
			Else
				oLinkNode.text = gsCStr(0)
				oDetailNode.text = gsCStr(0)
			End If

			oSubNode.appendChild(oLinkNode)
			oSubNode.appendChild(oDetailNode)

		Next

		' Continues with the same cursor left by the first loop, so a row not consumed there also
		' blocks this whole range.
		For Row = 1000 To 1015
			oLinkNode = oXML.createElement("cboExternalLinkList" & Row)
			oDetailNode = oXML.createElement("cboExternaldetail" & Row)

			If Not oRecLinks.EOF Then
				If oRecLinks("WebEntity").lValue = Row Then
					oLinkNode.text = oRecLinks.Fields("SiteIDLinkList").sValue
					oDetailNode.text = oRecLinks.Fields("SiteIDDetail").sValue
					oRecLinks.MoveNext() 'zeigt auf naechsten datensatz
				Else
					oLinkNode.text = gsCStr(0)
					oDetailNode.text = gsCStr(0)
				End If
			Else
				oLinkNode.text = gsCStr(0)
				oDetailNode.text = gsCStr(0)
			End If

			oSubNode.appendChild(oLinkNode)
			oSubNode.appendChild(oDetailNode)
		Next

		mbGetExternalSites = True

	End Function

	''' <summary>
	''' Fills the NavigationGeneral section with the navigation background and font (prefix
	''' "Navigation"), the single-table checkbox taken from the SimpleModulation property, and the
	''' change-country button settings.
	''' </summary>
	Private Function mbGetNavigationGeneral(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

		Dim oSubRoot As XmlNode
		Dim oSimpleNode As XmlNode
		Dim oNode As XmlNode

		oSubRoot = oXML.createElement("NavigationGeneral")
		oRoot.appendChild(oSubRoot)

		oSimpleNode = oXML.createElement("DlgParams")
		oSubRoot.appendChild(oSimpleNode)

		mSetBackground(oShopItem, oXML, oSimpleNode, "Navigation", ASPWebShopEnum.wfEnumImageType.wfImageTypeNavigationBackGround, oShopItem.wfTagStyleMasterHeader)

		mSetFontInfo(oShopItem, oXML, oSimpleNode, "Navigation", oShopItem.wfTagStyleHeader)

		oNode = oXML.createElement("chkSingleNavigationTable")
		oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSimpleModulation)
		oSimpleNode.appendChild(oNode)

		mSetOptionButton(oShopItem, oXML, oSimpleNode, "CountryChange", ASPWebShopEnum.wfEnumImageType.wfImageTypeChangeCountryButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextChangeCountryButton)

		mbGetNavigationGeneral = True

	End Function

	''' <summary>
	''' lMode chooses both the section element name and the range of entity numbers written: General
	''' 1–60, External 1000–1015, Products 2000–2015, Catalogs 3000–3015, Forms 4000–4015,
	''' BlockTexts 5000–5015. For each entity it writes text, image path per language and image
	''' description. Every mode except General and BlockTexts also writes the parameter; BlockTexts
	''' writes a show-case value and block-text styling instead.
	''' </summary>
	Private Function mbGetNavigationAction(ByVal oXML As XmlDocument, _
										   ByVal oRoot As XmlNode, _
										   ByVal oShopItem As ASPWebShopItem, _
										   ByVal lMode As wfEnumNavigationActions) As Boolean

		Dim i As Integer
		Dim oSubNode As XmlNode
		Dim oRootNode As XmlNode
		Dim oBM As ASPShopConfigInfo

		Select Case lMode
			Case wfEnumNavigationActions.wfEnumNavigationActionsGeneral
				oRootNode = oXML.createElement("NavigationActionGeneral")

			Case wfEnumNavigationActions.wfEnumNavigationActionsGeneralExternal
				oRootNode = oXML.createElement("NavigationActionExternal")

			Case wfEnumNavigationActions.wfEnumNavigationActionsProducts
				oRootNode = oXML.createElement("NavigationActionProducts")

			Case wfEnumNavigationActions.wfEnumNavigationActionsCatalogs
				oRootNode = oXML.createElement("NavigationActionCatalogs")

			Case wfEnumNavigationActions.wfEnumNavigationActionsForms
				oRootNode = oXML.createElement("NavigationActionForms")

			Case wfEnumNavigationActions.wfEnumNavigationActionBlockTexts
				oRootNode = oXML.createElement("NavigationActionBlockTexts")
		End Select

		' The parameter oRoot is reused below as a scratch variable for each new element, so the
		' section must be attached to the caller's node here, before that reuse.
		oRoot.appendChild(oRootNode)

		oSubNode = oXML.createElement("DlgParams")
		oRootNode.appendChild(oSubNode)

		' A single ASPShopConfigInfo serves every slot; its fields are overwritten on each
		' iteration.
		oBM = New ASPShopConfigInfo

		Select Case lMode
			Case wfEnumNavigationActions.wfEnumNavigationActionsGeneral

				For i = 1 To 60
					' lEntity is assigned before the gSet calls so that sText, the image paths and
					' sImageDesc read below belong to slot i rather than the previous one.
					oBM.lEntity = i

					oBM.gSetPropText(oShopItem)
					oBM.gSetImage(oShopItem)

					oRoot = oXML.createElement("txtText" & i)
					oRoot.text = oBM.sText
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtImage" & i)
					' The internal language's image uses the plain name. Other languages get a
					' "_language" suffix and the internal one is skipped, so it is not written
					' twice. Example: with languages DE and EN, internal DE and i = 5, the
					' elements are txtImage5 (DE) and txtImage5_EN.
					oRoot.text = oBM.sImagePath(oShopItem.sLanguageInternal)
					oSubNode.appendChild(oRoot)

					For Each oLang In oShopItem.colLanguages
						If gsCStr(oLang) <> oShopItem.sLanguageInternal Then
							oRoot = oXML.createElement("txtImage" & i & "_" & gsCStr(oLang))
							oRoot.text = oBM.sImagePath(oLang)
							oSubNode.appendChild(oRoot)

						End If

					Next

					oRoot = oXML.createElement("txtDesc" & i)
					oRoot.text = oBM.sImageDesc
					oSubNode.appendChild(oRoot)
				Next

			' External links differ from general ones only by the extra gSetParam call and the
			' txtParam element.
			Case wfEnumNavigationActions.wfEnumNavigationActionsGeneralExternal

				For i = 1000 To 1015
					oBM.lEntity = i
					oBM.gSetPropText(oShopItem)
					oBM.gSetImage(oShopItem)
					oBM.gSetParam(oShopItem)

					oRoot = oXML.createElement("txtText" & i)
					oRoot.text = oBM.sText
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtImage" & i)
					oRoot.text = oBM.sImagePath(oShopItem.sLanguageInternal)
					oSubNode.appendChild(oRoot)


					For Each oLang In oShopItem.colLanguages
						If gsCStr(oLang) <> oShopItem.sLanguageInternal Then
							oRoot = oXML.createElement("txtImage" & i & "_" & gsCStr(oLang))
							oRoot.text = oBM.sImagePath(oLang)
							oSubNode.appendChild(oRoot)

						End If

					Next


					oRoot = oXML.createElement("txtDesc" & i)
					oRoot.text = oBM.sImageDesc
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtParam" & i)
					oRoot.text = oBM.sParam
					oSubNode.appendChild(oRoot)
				Next

			Case wfEnumNavigationActions.wfEnumNavigationActionsProducts

				For i = 2000 To 2015
					oBM.lEntity = i
					oBM.gSetPropText(oShopItem)
					oBM.gSetImage(oShopItem)
					oBM.gSetParam(oShopItem)

					oRoot = oXML.createElement("txtText" & i)
					oRoot.text = oBM.sText
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtImage" & i)
					oRoot.text = oBM.sImagePath(oShopItem.sLanguageInternal)
					oSubNode.appendChild(oRoot)

					For Each oLang In oShopItem.colLanguages
						If gsCStr(oLang) <> oShopItem.sLanguageInternal Then
							oRoot = oXML.createElement("txtImage" & i & "_" & gsCStr(oLang))
							oRoot.text = oBM.sImagePath(oLang)
							oSubNode.appendChild(oRoot)

						End If

					Next

					oRoot = oXML.createElement("txtDesc" & i)
					oRoot.text = oBM.sImageDesc
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtParam" & i)
					oRoot.text = oBM.sParam
					oSubNode.appendChild(oRoot)

					' The "Ext" element carries the description of the Products entity named by
					' the parameter. It is added only when the parameter is non-empty, so an empty
					' slot has no Ext element at all rather than an empty one.
					If Not oBM.sParam = "" Then
						oRoot = oXML.createElement("txtParam" & i & "Ext")
						oRoot.text = gsGetEntityDesc(oShopItem.oClientInfo, "Products", oBM.sParam)
						oSubNode.appendChild(oRoot)
					End If
				Next

			Case wfEnumNavigationActions.wfEnumNavigationActionsCatalogs

				For i = 3000 To 3015
					oBM.lEntity = i
					oBM.gSetPropText(oShopItem)
					oBM.gSetImage(oShopItem)
					oBM.gSetParam(oShopItem)

					oRoot = oXML.createElement("txtText" & i)
					oRoot.text = oBM.sText
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtImage" & i)
					oRoot.text = oBM.sImagePath(oShopItem.sLanguageInternal)
					oSubNode.appendChild(oRoot)

					For Each oLang In oShopItem.colLanguages
						If gsCStr(oLang) <> oShopItem.sLanguageInternal Then
							oRoot = oXML.createElement("txtImage" & i & "_" & gsCStr(oLang))
							oRoot.text = oBM.sImagePath(oLang)
							oSubNode.appendChild(oRoot)

						End If

					Next

					oRoot = oXML.createElement("txtDesc" & i)
					oRoot.text = oBM.sImageDesc
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtParam" & i)
					oRoot.text = oBM.sParam
					oSubNode.appendChild(oRoot)

					If oBM.sParam <> "" Then
						oRoot = oXML.createElement("txtParam" & i & "Ext")
						' Same pattern as products, but the description is looked up among
						' ProductCatalogs.
						oRoot.text = gsGetEntityDesc(oShopItem.oClientInfo, "ProductCatalogs", oBM.sParam)
						oSubNode.appendChild(oRoot)
					End If
				Next

			Case wfEnumNavigationActions.wfEnumNavigationActionsForms

				For i = 4000 To 4015
					oBM.lEntity = i
					oBM.gSetPropText(oShopItem)
					oBM.gSetImage(oShopItem)
					oBM.gSetParam(oShopItem)

					oRoot = oXML.createElement("txtText" & i)
					oRoot.text = oBM.sText
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtImage" & i)
					oRoot.text = oBM.sImagePath(oShopItem.sLanguageInternal)
					oSubNode.appendChild(oRoot)

					For Each oLang In oShopItem.colLanguages
						If gsCStr(oLang) <> oShopItem.sLanguageInternal Then
							oRoot = oXML.createElement("txtImage" & i & "_" & gsCStr(oLang))
							oRoot.text = oBM.sImagePath(oLang)
							oSubNode.appendChild(oRoot)

						End If

					Next

					oRoot = oXML.createElement("txtDesc" & i)
					oRoot.text = oBM.sImageDesc
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtParam" & i)
					oRoot.text = oBM.sParam
					oSubNode.appendChild(oRoot)

					If oBM.sParam <> "" Then
						oRoot = oXML.createElement("txtParam" & i & "Ext")
						' Same pattern, with the description looked up among WebshopForms.
						oRoot.text = gsGetEntityDesc(oShopItem.oClientInfo, "WebshopForms", oBM.sParam)
						oSubNode.appendChild(oRoot)
					End If
				Next

			Case wfEnumNavigationActions.wfEnumNavigationActionBlockTexts

				For i = 5000 To 5015
					oBM.lEntity = i
					oBM.gSetPropText(oShopItem)
					oBM.gSetImage(oShopItem)
					oBM.gSetParam(oShopItem)

					oRoot = oXML.createElement("txtText" & i)
					oRoot.text = oBM.sText
					oSubNode.appendChild(oRoot)

					oRoot = oXML.createElement("txtImage" & i)
					oRoot.text = oBM.sImagePath(oShopItem.sLanguageInternal)
					oSubNode.appendChild(oRoot)

					For Each oLang In oShopItem.colLanguages
						If gsCStr(oLang) <> oShopItem.sLanguageInternal Then
							oRoot = oXML.createElement("txtImage" & i & "_" & gsCStr(oLang))
							oRoot.text = oBM.sImagePath(oLang)
							oSubNode.appendChild(oRoot)

						End If

					Next

					oRoot = oXML.createElement("txtDesc" & i)
					oRoot.text = oBM.sImageDesc
					oSubNode.appendChild(oRoot)

					' Block texts carry no parameter; each slot stores its lShowCase number
					' instead.
					oRoot = oXML.createElement("cboShowCase" & i)
					oRoot.text = gsCStr(oBM.lShowCase)
					oSubNode.appendChild(oRoot)

				Next

				' These font and background elements, and the cellpadding below, are added once
				' after the 16 slots, under the same DlgParams node.
				mSetFontInfo(oShopItem, oXML, oSubNode, "BlockText", oShopItem.wfTagStyleBlockText)

				mSetBackground(oShopItem, oXML, oSubNode, "BlockText", ASPWebShopEnum.wfEnumImageType.wfImageTypeBlockTextBackGround, oShopItem.wfTagStyleMasterBlockText)

				oRootNode.appendChild(oSubNode)

				oRoot = oXML.createElement("txtBlockTextCellpadding")
				oRoot.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBlockCellpadding)
				oSubNode.appendChild(oRoot)

		End Select

		mbGetNavigationAction = True

	End Function

	''' <summary>
	''' Fills the NavigationDesign section: the layout checkbox from the NavigationLayout property,
	''' then eight slots for each navigation row. Row IDs 1, 2 and 3 become the suffixes Top, Middle
	''' and Bottom in mbGetNavigationInfo. The elements therefore appear as all Top slots, then all
	''' Middle slots, then all Bottom slots.
	''' </summary>
	Private Function mbGetNavigationDesign(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

		Dim lID As Integer
		Dim oSubNode As XmlNode
		Dim oRootNode As XmlNode


		oRootNode = oXML.createElement("NavigationDesign")
		oRoot.appendChild(oRootNode)

		oSubNode = oXML.createElement("DlgParams")

		' oRoot is reused as a scratch element here, after the section was already attached to the
		' caller's node.
		oRoot = oXML.createElement("chkLayout")
		oRoot.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNavigationLayout)
		oSubNode.appendChild(oRoot)

		For lID = 1 To 8
			mbGetNavigationInfo(oXML, oSubNode, oShopItem, lID, 1)
		Next lID

		For lID = 1 To 8
			mbGetNavigationInfo(oXML, oSubNode, oShopItem, lID, 2)
		Next lID

		For lID = 1 To 8
			mbGetNavigationInfo(oXML, oSubNode, oShopItem, lID, 3)
		Next lID

		oRootNode.appendChild(oSubNode)

		mbGetNavigationDesign = True

	End Function

	''' <summary>
	''' Writes one navigation row section: lRowID 1, 2 or 3 selects NavigationTop, Navigation or
	''' NavigationBottom. Each row covers slots 1–7, while mbGetNavigationDesign covers 1–8.
	''' </summary>
	Private Function mbGetNavigation(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem, ByVal lRowID As Integer) As Boolean

		Dim i As Integer
		Dim oSubNode As XmlNode
		Dim oRootNode As XmlNode
		Dim sTag As String = ""

		Select Case lRowID
			Case 1
				sTag = "NavigationTop"
			Case 2
				sTag = "Navigation"
			Case 3
				sTag = "NavigationBottom"
		End Select


		oRootNode = oXML.createElement(sTag)
		oRoot.appendChild(oRootNode)

		oSubNode = oXML.createElement("DlgParams")

		For i = 1 To 7
			mbGetNavigationInfo(oXML, oSubNode, oShopItem, i, lRowID)
		Next


		oRootNode.appendChild(oSubNode)

		' Only the middle row adds the navigation background and font, and they follow the seven
		' slot elements inside DlgParams.
		If lRowID = 2 Then
			mSetBackground(oShopItem, oXML, oSubNode, "Navigation", ASPWebShopEnum.wfEnumImageType.wfImageTypeNavigationBackGround, oShopItem.wfTagStyleMasterHeader)
			mSetFontInfo(oShopItem, oXML, oSubNode, "Navigation", oShopItem.wfTagStyleHeader)
		End If

		mbGetNavigation = True

	End Function

	''' <summary>
	''' Writes two elements for one navigation slot, named with the row suffix and slot number.
	''' cboPositionType holds the entity number that gbSetInfo resolved; txtColumnCount holds the
	''' colspan value read from the slot's column tag, or "1" when the tag has no colspan.
	''' </summary>
	Private Function mbGetNavigationInfo(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem, ByVal lID As Integer, ByVal lRowID As Integer) As Boolean

		Dim lIndex As Integer
		Dim lCounter As Integer
		Dim lEnd As Integer
		Dim oBM As ASPShopConfigInfo
		Dim oNode As XmlNode
		Dim sRowID As String = ""
		Dim sColumnCount As String

		Select Case lRowID
			Case 1
				sRowID = "Top"
			Case 2
				sRowID = "Middle"
			Case 3
				sRowID = "Bottom"
		End Select
		' lEnd carries the slot number into gbSetInfo, which fills oBM.lEntity and oBM.sTagColumn
		' read below.
		lEnd = lID
		Try

			oBM = New ASPShopConfigInfo

			oBM.gbSetInfo(oShopItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeHeader, lRowID, 2, lEnd)

			oNode = oXML.createElement("cboPositionType" & sRowID & lID)
			oNode.text = gsCStr(oBM.lEntity)
			oRoot.appendChild(oNode)

			' The search ignores case because of CompareMethod.Text. The parse assumes exactly two
			' characters, '=' and a double quote, follow "colspan", and it reads up to the next
			' double quote. Example: for <td colspan="3"> the match is at 5, lIndex becomes 5 + 7
			' + 2 = 14, the closing quote is at 15, and Mid returns "3".
			lIndex = InStr(1, oBM.sTagColumn, "colspan", CompareMethod.Text)

			If lIndex > 0 Then

				lIndex = lIndex + Len("colspan") + 2
				' If no closing quote follows, lCounter is 0 and Mid gets a negative length, which
				' throws and is handled by the Catch below.
				lCounter = InStr(lIndex, oBM.sTagColumn, Chr(34), CompareMethod.Text)
				sColumnCount = Mid(oBM.sTagColumn, lIndex, (lCounter - lIndex))
			Else
				sColumnCount = "1"
			End If

			oNode = oXML.createElement("txtColumnCount" & sRowID & lID)
			oNode.text = sColumnCount
			oRoot.appendChild(oNode)
			oNode = Nothing

			oBM = Nothing

			mbGetNavigationInfo = True

		Catch ex As Exception
			mbGetNavigationInfo = False
			oShopItem.oClientInfo.LogSysEvent("mbGetNavigationInfo " & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Fills the DetailElse section with ten background groups. Each pairs a prefix such as
	''' "ShopAGB" with its background image type and its memo-type style tag.
	''' </summary>
	Private Function mbGetDetailElse(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

		Dim oSubRoot As XmlNode
		Dim oSimpleNode As XmlNode

		oSubRoot = oXML.createElement("DetailElse")
		oRoot.appendChild(oSubRoot)

		oSimpleNode = oXML.createElement("DlgParams")
		oSubRoot.appendChild(oSimpleNode)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopAGB", ASPWebShopEnum.wfEnumImageType.wfImageTypeAGBBackGround, oShopItem.wfTagStyleMemoTypeAGB)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopWRR", ASPWebShopEnum.wfEnumImageType.wfImageTypeWRRBackGround, oShopItem.wfTagStyleMemoTypeWRR)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopNews", ASPWebShopEnum.wfEnumImageType.wfImageTypeNewsBackGround, oShopItem.wfTagStyleMemoTypeNews)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopContact", ASPWebShopEnum.wfEnumImageType.wfImageTypeContactBackGround, oShopItem.wfTagStyleMemoTypeContact)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopFeedback", ASPWebShopEnum.wfEnumImageType.wfImageTypeFeedbackBackGround, oShopItem.wfTagStyleMemoTypeFeedback)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopHelp", ASPWebShopEnum.wfEnumImageType.wfImageTypeHelpBackGround, oShopItem.wfTagStyleMemoTypeHelp)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopInfo", ASPWebShopEnum.wfEnumImageType.wfImageTypeInfoBackGround, oShopItem.wfTagStyleMemoTypeInfo)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopJobs", ASPWebShopEnum.wfEnumImageType.wfImageTypeJobsBackGround, oShopItem.wfTagStyleMemoTypeJobs)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopMess", ASPWebShopEnum.wfEnumImageType.wfImageTypeMessBackGround, oShopItem.wfTagStyleMemoTypeMess)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ShopPress", ASPWebShopEnum.wfEnumImageType.wfImageTypePressBackGround, oShopItem.wfTagStyleMemoTypePress)

		mbGetDetailElse = True

	End Function

	''' <summary>
	''' Fills the ProductGroups section with the base link-list font and background under the prefix
	''' "ProductGroup", then six level fonts and six selected-level fonts.
	''' </summary>
	Private Function mbGetProductGroups(ByVal oXML As XmlDocument, _
										ByVal oRoot As XmlNode, _
										ByVal oShopItem As ASPWebShopItem) As Boolean

		Dim lID As Integer
		Dim oSubRoot As XmlNode
		Dim oSimpleNode As XmlNode

		oSubRoot = oXML.createElement("ProductGroups")
		oRoot.appendChild(oSubRoot)

		oSimpleNode = oXML.createElement("DlgParams")

		oSubRoot.appendChild(oSimpleNode)

		' ---------------------------------------------------------
		' Produktgruppen (Tag Definitionen für Produktgruppen )
		' ---------------------------------------------------------
		mSetFontInfo(oShopItem, oXML, oSimpleNode, "ProductGroup", oShopItem.wfTagStyleLinkList)

		mSetBackground(oShopItem, oXML, oSimpleNode, "ProductGroup", _
					   ASPWebShopEnum.wfEnumImageType.wfImageTypeLinkListBackGround, _
					   oShopItem.wfTagStyleMasterLinkList)

		' Produktgruppen
		For lID = 1 To 6
			' The level number is appended to both the prefix and the style tag. Example: level 3
			' gives the prefix "ProductGroup_3" with the tag wfTagStyleLinkList & "3", and the
			' selected loop gives "ProductGroupSelected_3" with wfTagStyleLinkListSelected & "3".
			mSetFontInfo(oShopItem, oXML, oSimpleNode, _
						 "ProductGroup_" & lID, _
						 oShopItem.wfTagStyleLinkList & lID)
		Next lID

		For lID = 1 To 6
			mSetFontInfo(oShopItem, oXML, oSimpleNode, _
						 "ProductGroupSelected_" & lID, _
						 oShopItem.wfTagStyleLinkListSelected & lID)
		Next lID

		mbGetProductGroups = True

	End Function

#End Region

End Class
