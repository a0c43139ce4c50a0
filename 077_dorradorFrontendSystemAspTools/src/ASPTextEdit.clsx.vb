Option Strict Off
Imports System.Web.UI
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main.Tools
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.FrontendSystem.AspTools.AspCombo
Imports dorrador.FrontendSystem.AspTools.Dialogs

''' <summary>
''' Builds the markup for a browser rich-text editor. The parts are a toolbar driven by an XML
''' template, an editable DIV or iframe, an optional column with two clipboards, and hidden inputs
''' that hold state for the client scripts. Every element id and script variable is suffixed with
''' the id given to the constructor, so several editors can sit on one page. The template is loaded
''' lazily by the first helper that needs a template value.
''' </summary>
Public Class ASPTextEdit
	''' <summary>
	''' Default pixel width. sGetHTML uses it only when msWidth is empty, and it is always written
	''' into the hidden parameter field.
	''' </summary>
	Private mlWidth As Integer = 500
	Private mlHeight As Integer = 300
	''' <summary>
	''' Free CSS width such as "80%". When it is empty, sGetHTML fills it from mlWidth (500 gives
	''' "500px"), and the filled value stays for later calls.
	''' </summary>
	Private msWidth As String = ""
	Private msHeight As String = ""
	Private msCustomFrameStyle As String = ""
	''' <summary>
	''' Prefix of the outer DIV's style. sGetHTML appends width and height after it.
	''' </summary>
	Private msCustomDivStyle As String = "background-Color:white;" _
	 & "font-family:Times;"
	''' <summary>
	''' Added to the editable DIV only when the template's Animations flag is set.
	''' </summary>
	Private msCustomTextEditDivStyle As String = "font-family:Times;"
	''' <summary>
	''' Raw attribute text placed inside the outer table tag, so it must be complete attribute
	''' syntax rather than CSS.
	''' </summary>
	Private msCustomTableStyle As String = "class=""dialogTable"""
	Private msCustomButtonStyle As String = ""
	''' <summary>
	''' Raw attribute text placed inside the toolbar table tag, in the same form as
	''' msCustomTableStyle.
	''' </summary>
	Private msCustomButtonTableStyle As String = "class=""dialogTable"""
	''' <summary>
	''' Combined with the template's FrameStyle for the editing element, and stored in the hidden
	''' parameter field.
	''' </summary>
	Private msCustomStyleIframe As String = ""

	''' <summary>
	''' "DEFAULT" in any case, or an empty string, loads the default file under the application
	''' path. Any other name, including this initial "ALL", is looked up in tsTextEditorTemplates.
	''' </summary>
	Private msTemplateName As String = "ALL"
	''' <summary>
	''' Overwritten by every database template load. A value that starts with "&lt;" is parsed as
	''' XML; any other value is treated as a path relative to the application path.
	''' </summary>
	Private msTemplateXML As String = ""
	''' <summary>
	''' Parsed template. It stays Nothing until the first helper loads it.
	''' </summary>
	Private moTemplateXML As XmlDocument
	Private mbNoClipboards As Boolean
	Private msHTMLText As String = ""
	''' <summary>
	''' Key part for the stored initial text. It is renewed on each sHTMLText assignment and stays
	''' empty until the first one.
	''' </summary>
	Private msGUID As String = ""
	Private mbUseDivControl As Boolean = True
	Private mbIsReadOnly As Boolean
	Private mbSetNoFocus As Boolean
	''' <summary>
	''' Suffix for all generated element ids and script variables. It is set only by the
	''' constructor.
	''' </summary>
	Private msID As String
	Private moClientInfo As ClientInfo
	''' <summary>
	''' Receives one "&lt;Name&gt;-1&lt;/Name&gt;" fragment for each template flag check, so it
	''' grows with every check.
	''' </summary>
	Private sNames As String

	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public Property bSetNoFocus() As Boolean
		Get
			bSetNoFocus = mbSetNoFocus
		End Get
		Set(ByVal Value As Boolean)
			mbSetNoFocus = Value
		End Set
	End Property
	Public ReadOnly Property sID() As String
		Get
			' The id is used unquoted in ids and script variable names, and quoted as a JavaScript
			' string in handler arguments.
			sID = msID
		End Get
	End Property


	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
  Public Property bIsReadOnly() As Boolean
		Get
			bIsReadOnly = mbIsReadOnly
		End Get
		Set(ByVal Value As Boolean)
			mbIsReadOnly = Value
		End Set
	End Property
	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public Property bUseDivControl() As Boolean
		Get
			bUseDivControl = mbUseDivControl
		End Get
		Set(ByVal Value As Boolean)
			mbUseDivControl = Value
		End Set
	End Property
	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public ReadOnly Property sGUID() As String
		Get
			' Empty until sHTMLText has been assigned. sGetHTML passes it to the client init
			' calls.
			sGUID = msGUID
		End Get
	End Property
	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public Property sHTMLText() As String
		Get
			sHTMLText = msHTMLText
		End Get
		Set(ByVal Value As String)
			' Besides storing the text, the setter saves it as a client value under the key sID &
			' "_" & msGUID. moClientInfo must therefore already be set by the constructor.
			msHTMLText = Value
			' Each assignment gets a new GUID and so a new client-value key. sGetHTML emits
			' whichever GUID is current, so the text must be assigned before sGetHTML is called.
			msGUID = System.Guid.NewGuid.ToString()
			' Looks for "<DIV" within the first five characters, so one leading character such as
			' a space is allowed. The False compare argument converts to a binary, case-sensitive
			' comparison. "<DIV>x</DIV>" is stored as it is, but "<div>x</div>" is wrapped again
			' as "<DIV><div>x</div></DIV>".
			If InStr(1, Left(msHTMLText, 5), "<DIV", False) > 0 Then
				gbSetClientValue(moClientInfo, sID & "_" & msGUID, msHTMLText)
			Else
				gbSetClientValue(moClientInfo, sID & "_" & msGUID, "<DIV>" & msHTMLText & "</DIV>")
			End If
		End Set
	End Property

	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
 Public Property bNoClipboards() As Boolean
		Get
			bNoClipboards = mbNoClipboards
		End Get
		Set(ByVal Value As Boolean)
			mbNoClipboards = Value
		End Set
	End Property


	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public Property sWidth() As String
		Get
			sWidth = msWidth
		End Get
		Set(ByVal Value As String)
			msWidth = Value
		End Set
	End Property
	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
 Public Property sHeight() As String
		Get
			sHeight = msHeight
		End Get
		Set(ByVal Value As String)
			msHeight = Value
		End Set
	End Property

	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
  Public Property lWidth() As Integer
		Get
			lWidth = mlWidth
		End Get
		Set(ByVal Value As Integer)
			mlWidth = Value
		End Set
	End Property
	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	  Public Property lHeight() As Integer
		Get
			lHeight = mlHeight
		End Get
		Set(ByVal Value As Integer)
			mlHeight = Value
		End Set
	End Property
	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public Property sTemplateName() As String
		Get
			sTemplateName = msTemplateName
		End Get
		Set(ByVal Value As String)
			msTemplateName = Value
		End Set
	End Property
	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public Property sTemplateXML() As String
		Get
			sTemplateXML = msTemplateXML
		End Get
		Set(ByVal Value As String)
			msTemplateXML = Value
		End Set
	End Property

	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
   Public Property sCustomFrameStyle() As String
		Get
			sCustomFrameStyle = msCustomFrameStyle
		End Get
		Set(ByVal Value As String)
			msCustomFrameStyle = Value
		End Set
	End Property

	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
		 Public Property sCustomTableStyle() As String
		Get
			sCustomTableStyle = msCustomTableStyle
		End Get
		Set(ByVal Value As String)
			msCustomTableStyle = Value
		End Set
	End Property

	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public Property sCustomButtonStyle() As String
		Get
			sCustomButtonStyle = msCustomButtonStyle
		End Get
		Set(ByVal Value As String)
			msCustomButtonStyle = Value
		End Set
	End Property

	<System.ComponentModel.Bindable(True), System.ComponentModel.Category("Appearance")> _
	Public Property sCustomButtonTableStyle() As String
		Get
			sCustomButtonTableStyle = msCustomButtonTableStyle
		End Get
		Set(ByVal Value As String)
			msCustomButtonTableStyle = Value
		End Set
	End Property
	''' <summary>
	''' Produces the whole editor markup in this order: script includes, outer DIV, toolbar table
	''' from the template, editing element, clipboard column, then the hidden state inputs. Template
	''' flags are read on the way, which loads the template on first use. As a side effect, empty
	''' msWidth and msHeight are filled with pixel values.
	''' </summary>
	Public Function sGetHTML() As String
		Dim sHTML As FastString = New FastString
		Dim bIsIE As Boolean
		Dim sClipboard As String
		Dim sButtonStyle As String
		Dim sHTMLParams As String
		Dim sText As String
		Dim sClip1Style As String
		Dim sClip2Style As String
		Dim sDefaultClip1 As String
		Dim sDefaultClip2 As String
		Dim sScriptID As String

		' Decides whether the clipboard column is shown.
		bIsIE = gbIsIE(moClientInfo)




		' The id wrapped in single quotes, for use as a string argument in generated JavaScript
		' calls.
		sScriptID = "'" & sID & "'"

		' Both script includes come before any markup whose handlers name client functions.
		sHTML.bAppend("<Script LANGUAGE=""JavaScript"" SRC=""" & moClientInfo.sWebPageRoot & "/IE50/JS/wfASPTextEdit.js""></Script>" & vbCrLf)
		sHTML.bAppend("<Script LANGUAGE=""JavaScript"" SRC=""" & moClientInfo.sWebPageRoot & "/IE50/JS/wfServerMethod.js""></Script>" & vbCrLf)
		'Prepare the EditorDiv
		sHTML.bAppend("<DIV ")
		sHTML.bAppend("id=""divTextEdit_" & sID & """ ")

		' The filled value is kept in the field, so a later change to lWidth has no effect once
		' sGetHTML has run.
		If msWidth = "" Then
			msWidth = gsCStr(mlWidth) & "px"
		End If
		If msHeight = "" Then
			msHeight = gsCStr(mlHeight) & "px"
		End If

		' The custom DIV style comes first, so the width and height that follow it override any
		' width or height set inside it.
		sHTML.bAppend(" style='" & msCustomDivStyle & ";width:" & msWidth & ";height:" & msHeight & "'")
		sHTML.bAppend(" >")

		sHTML.bAppend("<table  " & msCustomTableStyle & " id=""tblTextEdit""  style='width:100%;height:100%' " _
		 & " 1onclick='document.all.item(""fraTextEdit_" & sID & """).focus();'  cellpadding=""1"" cellspacing=""1"" " _
		 & " ")

		sHTML.bAppend(">")

		' The toolbar is still rendered when read-only, either through the template's ReadOnly
		' flag or the property. It is only hidden with display:none, so its elements keep existing
		' in the page.
		If Not (mbCkeckTemplateValue(moClientInfo, "ReadOnly") Or mbIsReadOnly) Then
			sHTML.bAppend("<TR><TD height='1%' style='width:100%' colspan=5  ><table id=""tblToolBar_" & sID & """ style='width:100%' " & msCustomButtonTableStyle & ">")
		Else
			sHTML.bAppend("<TR><TD height='1%' style='width:100%' colspan=5  ><table id=""tblToolBar_" & sID & """ style='display:none;width:100%' " & msCustomButtonTableStyle & ">")
		End If

		' Each wfDialogRow of the template becomes one row inside the toolbar table opened above.
		sHTML.bAppend(mfsRenderHTMLFromTemplate(moClientInfo).sString)

		sHTML.bAppend("</table></TD></TR>")

		'Make the Frame

		sButtonStyle = ""
		' A custom button style replaces the whole default attribute text, including the hover and
		' press handlers.
		If msCustomButtonStyle <> "" Then
			sButtonStyle = msCustomButtonStyle
		Else
			sButtonStyle = "style='border:1px buttonface solid' onmouseover=""this.style.border = '1px buttonhighlight outset'; "" " _
					& " onmouseout=""this.style.border = '1px buttonface solid'; "" " _
					& " onmousedown=""this.style.border = '1px buttonhighlight inset'; "" " _
					& " onmouseup=""this.style.border = '1px buttonhighlight outset'; "" " _
					& " onDragStart=""return(false);"" " _
					& " onDrag=""return(false);""" _
			 & " "
		End If
		sHTML.bAppend("<tr style='height:100%'>")
		sHTML.bAppend("<td colspan=1 1align=""center"" width=100% style='height:100%'>")

		' The DIV and iframe branches each open only part of the tag. The style attribute opened
		' here is closed by the branch below that reads FrameStyle.
		If mbUseDivControl Then

			sHTML.bAppend("<DIV ContentEditable='true' style='padding:2px;")

			sHTML.bAppend("border-right:2px gray solid;border-top:1px gray solid;" _
			 & "border-left:1px gray solid;border-top:1px gray solid;border-bottom:2px gray solid;")
			' With Animations set, the editor starts hidden and gets an IE alpha and blend filter,
			' plus the custom editor DIV style.
			If mbCkeckTemplateValue(moClientInfo, "Animations") Then
				sHTML.bAppend("visibility:hidden;")
				sHTML.bAppend(msCustomTextEditDivStyle)
				sHTML.bAppend(" filter:alpha(opacity=100) blendTrans(Duration=1); ")
			End If

		Else
			sHTML.bAppend("<iframe style='")
		End If
		' Either the custom iframe style plus the template's FrameStyle is used, or white
		' background with automatic scrollbars is the fallback. Both branches end the quoted style
		' attribute that was opened above.
		If msGetTemplateValue(moClientInfo, "FrameStyle") <> "" Or msCustomStyleIframe <> "" Then
			sHTML.bAppend(" ;" & msCustomStyleIframe & "; " & msGetTemplateValue(moClientInfo, "FrameStyle") & " ' ")
		Else
			sHTML.bAppend(" background-Color:white; overflow-X:auto; overflow-Y:auto;' ")
		End If

		' The element id fraTextEdit_<id> is the one the outer table's click handler focuses.
		sHTML.bAppend(" id=""fraTextEdit_" & sID & """ ")
		' The DIV editor only gets a keydown hook. Its setup runs from the script emitted after
		' the tag. The iframe is set up from its onload handler.
		If mbUseDivControl Then
			sHTML.bAppend(" onkeydown=""mOnKeyDown('" & sID & "');"" ")
		Else
			If Not (mbCkeckTemplateValue(moClientInfo, "ReadOnly") Or mbIsReadOnly) Then
				' fraInitContent with the current GUID is added only when initial text was
				' assigned. The read-only branch also appends mSetReadOnly.
				If sHTMLText <> "" Then
					sHTML.bAppend(" onload=""fraInit('" & sID & "');fraInitContent('" & sID & "','" & sGUID & "');"" ")
				Else
					sHTML.bAppend(" onload=""fraInit('" & sID & "');"" ")
				End If

			Else
				If sHTMLText <> "" Then
					sHTML.bAppend(" onload=""fraInit('" & sID & "');fraInitContent('" & sID & "','" & sGUID & "');mSetReadOnly('" & sID & "');"" ")
				Else
					sHTML.bAppend(" onload=""fraInit('" & sID & "');mSetReadOnly('" & sID & "');"" ")
				End If

			End If

		End If
		' A second style attribute, added after the one closed above.
		sHTML.bAppend(" style='height:100%' ")
		sHTML.bAppend(">")

		' For the DIV editor, the tag is closed and an inline script runs mInitTextEditCtl 100 ms
		' later. The call gets the id, the GUID and the read-only flag converted by glCInt.
		If mbUseDivControl Then
			sHTML.bAppend("</DIV>")

			sHTML.bAppend("<SCRIPT Language=""Javascript"">")
			If Not (mbCkeckTemplateValue(moClientInfo, "ReadOnly") Or mbIsReadOnly) Then
				sHTML.bAppend("window.setTimeout(""mInitTextEditCtl('" & sID & "','" & sGUID & "'," & DataTypeFunctions.glCInt(mbIsReadOnly) & ");"",100);")
			Else
				sHTML.bAppend("window.setTimeout(""mInitTextEditCtl('" & sID & "','" & sGUID & "'," & DataTypeFunctions.glCInt(mbIsReadOnly) & ");"",100);")
			End If

			' The undo variables are global and named after the id (id "ed1" gives
			' sUndoState_ed1), so the id has to be valid inside a JavaScript identifier.
			sHTML.bAppend("var sUndoState_" & sID & "=new Array(); ")
			sHTML.bAppend("var lCurrentUndoIndex_" & sID & "=0; ")
			sHTML.bAppend("var lLastUndoIndex_" & sID & "=0; ")

			sHTML.bAppend("</SCRIPT>")
		Else
			sHTML.bAppend("</iframe> ")
		End If

		sHTML.bAppend("</td>")

		'        Make the Clipboard
		sClipboard = "style='border:1px silver solid' " _
		& " onmouseover=""this.style.border = '1px buttonhighlight outset'; "" " _
		& " onmouseout=""this.style.border = '1px silver solid'; "" " _
		& " onmousedown=""this.style.border = '1px buttonhighlight inset'; "" " _
		& " onmouseup=""this.style.border = '1px buttonhighlight outset'; "" " _
		& " onDragStart=""return(false);"" " _
		& " onDrag=""return(false);""" _
		& " "
		' The clipboard column is emitted unless the template sets DisableClipboards or
		' bNoClipboards is True.
		If Not mbCkeckTemplateValue(moClientInfo, "DisableClipboards") And Not mbNoClipboards Then
			sHTML.bAppend("<td  id=""Clipboards_" & sID & """  colspan=1 valign=top")
			' For non-IE browsers the column is still emitted but hidden, so the ids it contains
			' stay available to scripts.
			If Not bIsIE Then
				sHTML.bAppend(" style=""display:none"" ")
			End If
			sHTML.bAppend(" >")
			sHTML.bAppend("<table cellpadding=0 cellspacing=0 >")
			'Create the Clip1
			sClip1Style = "none"
			' The clip contents come from the client value "TextEditor_Clip1". That key carries no
			' editor id, so every editor on the page shows the same stored clip.
			sDefaultClip1 = gsGetClientValue(moClientInfo, "TextEditor_Clip1", "")
			' A clip row is shown only when something is stored; otherwise it starts with
			' display:none.
			If sDefaultClip1 <> "" Then
				sClip1Style = "inline"
			End If
			sHTML.bAppend("<tr id=""Clipboard1_" & sID & """ colspan=1  style='display:" & sClip1Style & "' >")
			sHTML.bAppend("<td id=""HeaderClipboard1a_" & sID & """ colspan=1  style=""font-size:8pt;color:white;" _
			& "background-Image: url(" & moClientInfo.sWebPageRoot & "/images/mgrad.gif);" _
			& "background-repeat:'repeat-x'"">")
			' The clip number is appended to the translated label, for example the label for
			' "Ablage" followed by "1".
			sHTML.bAppend(gsTranslate(moClientInfo, "Ablage") & 1)
			sHTML.bAppend("</td>")
			' The header cells pass the quoted id and the clip number 1 to the client fill and
			' close functions.
			sHTML.bAppend("<td align=right id=""HeaderClipboard1b_" & sID & """ onClick=""mFillClipboardFromClip(" & sScriptID & ",1)"" style=""font-size:8pt;color:white;" _
			& "background-Image: url(" & moClientInfo.sWebPageRoot & "/images/mgrad.gif);" _
			& "background-repeat:'repeat-x'"">")
			sHTML.bAppend("<img id='imgCloseclipboard' hspace=""1"" vspace=1 align=absmiddle " & sClipboard & " src=""" & moClientInfo.sWebPageRoot & "/images/textEditor/fillclipboard.gif""  alt=""" _
			& gsTranslate(moClientInfo, "Inhalt in die Zwischenablage schreiben.(Alternativ: markieren Sie hier den Text und ziehen diesen mittels Maus an die einzufügende Position.)") & """>")
			sHTML.bAppend("</td>")
			sHTML.bAppend("<td align=right id=""HeaderClipboard1c_" & sID & """ onClick=""mCloseClipboard(" & sScriptID & ",1)"" style=""font-size:8pt;color:white;" _
			& "background-Image: url(" & moClientInfo.sWebPageRoot & "/images/mgrad.gif);" _
			& "background-repeat:'repeat-x'"">")
			sHTML.bAppend("<img id='imgCloseclipboard' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & moClientInfo.sWebPageRoot & "/images/textEditor/Closeclipboard.gif""  alt=""" _
			& gsTranslate(moClientInfo, "Diese Zwischenablage schließen.") & """>")
			sHTML.bAppend("</td>")
			sHTML.bAppend("</tr>")
			sHTML.bAppend("<tr>")
			sHTML.bAppend("<td colspan=3>")
			' The clip element follows the editor type, so the DIV mode gets an editable DIV and
			' the iframe mode gets an iframe.
			If mbUseDivControl Then
				sHTML.bAppend("<DIV ContentEditable='true'  style='width:120px;height:150px;zoom:80%;background-Color:white;overflow-X:auto;overflow-Y:auto' ")
			Else
				sHTML.bAppend("<iframe ")
			End If
			' Two style attributes are written here, the display one first and the fixed size
			' second.
			sHTML.bAppend(" id=""fraClipboard1_" & sID & """  style='display:" & sClip1Style & "' ")
			sHTML.bAppend(" style='width:90px;height:100px;border-style:none;'  ")
			sHTML.bAppend(" frameborder=0 >")
			' The stored clip markup is inserted without further processing.
			sHTML.bAppend(sDefaultClip1)
			If mbUseDivControl Then
				sHTML.bAppend("</DIV>")
			Else
				sHTML.bAppend("</iframe> ")
			End If

			sHTML.bAppend("</td>")
			sHTML.bAppend("</tr>")

			'Create the Clip2
			sClip2Style = "none"
			' Clip 2 repeats the clip 1 structure with the key "TextEditor_Clip2" and the number 2
			' in all ids and handler calls.
			sDefaultClip2 = gsGetClientValue(moClientInfo, "TextEditor_Clip2", "")
			If sDefaultClip2 <> "" Then
				sClip2Style = "inline"
			End If

			sHTML.bAppend("<tr id=""Clipboard2_" & sID & """ colspan=1  style='display:" & sClip2Style & "' >")
			sHTML.bAppend("<td id=""HeaderClipboard2a_" & sID & """ colspan=1  style=""font-size:8pt;color:white;background-Image: url(" & moClientInfo.sWebPageRoot & "/images/mgrad.gif);background-repeat:'repeat-x'"">")

			sHTML.bAppend(gsTranslate(moClientInfo, "Ablage") & 2)
			sHTML.bAppend("</td>")
			sHTML.bAppend("<td  align=right id=""HeaderClipboard2b_" & sID & """ onClick=""mFillClipboardFromClip(" & sScriptID & ",2)""  style=""font-size:8pt;color:white;" _
			& "background-Image: url(" & moClientInfo.sWebPageRoot & "/images/mgrad.gif);" _
			& "background-repeat:'repeat-x'"">")
			sHTML.bAppend("<img id='imgCloseclipboard' hspace=""1"" vspace=1 align=absmiddle " & sClipboard & " src=""" & moClientInfo.sWebPageRoot & "/images/textEditor/fillclipboard.gif""  alt=""" _
			& gsTranslate(moClientInfo, "Inhalt in die Zwischenablage schreiben.(Alternativ: markieren Sie hier den Text und ziehen diesen mittels Maus an die einzufügende Position.)") & """>")

			sHTML.bAppend("</td>")

			sHTML.bAppend("<td  align=right id=""HeaderClipboard2c_" & sID & """ onClick=""mCloseClipboard(" & sScriptID & ",2)""  style=""font-size:8pt;color:white;" _
			& "background-Image: url(" & moClientInfo.sWebPageRoot & "/images/mgrad.gif);" _
			& "background-repeat:'repeat-x'"">")
			sHTML.bAppend("<img id='imgCloseclipboard' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & moClientInfo.sWebPageRoot & "/images/textEditor/Closeclipboard.gif""  alt=""" _
			& gsTranslate(moClientInfo, "Diese Zwischenablage schließen.") & """>")

			sHTML.bAppend("</td>")
			sHTML.bAppend("</tr>")
			sHTML.bAppend("<tr>")
			sHTML.bAppend("<td colspan=3 >")
			If mbUseDivControl Then
				sHTML.bAppend("<DIV ContentEditable='true' style='width:120px;height:150px;zoom:80%;background-Color:white;overflow-X:auto;overflow-Y:auto' ")
			Else
				sHTML.bAppend("<iframe ")
			End If
			sHTML.bAppend(" id=""fraClipboard2_" & sID & """   style='display:" & sClip2Style & "'")
			sHTML.bAppend(" style='width:90px;height:100px;border-style:none;'  ")
			sHTML.bAppend(" frameborder=0 >")
			sHTML.bAppend(sDefaultClip2)

			If mbUseDivControl Then
				sHTML.bAppend("</DIV>")
			Else
				sHTML.bAppend("</iframe> ")
			End If
			sHTML.bAppend("</td>")
			sHTML.bAppend("</tr>")
			' A filler row of 100% height, placed after the clips.
			sHTML.bAppend("<tr>")
			sHTML.bAppend("<td height=100%>")
			sHTML.bAppend("</td>")
			sHTML.bAppend("</tr>")
			sHTML.bAppend("</table>")
			sHTML.bAppend("</td>")
		End If
		sHTML.bAppend("</tr>")


		sHTML.bAppend("</table>")

		'Save the template parameters into a hidden field
		sHTMLParams = ""
		sHTMLParams = sHTMLParams & mlWidth & ";"
		sHTMLParams = sHTMLParams & mlHeight & ";"
		sHTMLParams = sHTMLParams & msCustomFrameStyle & ";"
		sHTMLParams = sHTMLParams & msCustomStyleIframe & ";"

		' The stored value ends with a space before the closing quote, for example "500;300;;; ".
		' This input sits inside the outer DIV; the remaining inputs follow after it.
		sHTML.bAppend("<INPUT id=""txtTextEditParams_" & sID & """ type='Hidden' value=""" & sHTMLParams & " "" >")
		sHTML.bAppend("</DIV>")
		' These inputs carry both id and name, so their values are posted with the form. They all
		' start at their initial states here.
		sHTML.bAppend("<INPUT id=""txtIsHTMLMode_" & sID & """ name=""txtIsHTMLMode_" & sID & """ type='Hidden' value='0' >")
		sHTML.bAppend("<INPUT id=""txtIsReadOnlyMode_" & sID & """ name=""txtIsReadOnlyMode_" & sID & """ type='Hidden' value='0' >")
		' -1 when bSetNoFocus is set, otherwise 0.
		sHTML.bAppend("<INPUT id=""txtSetNoFocus_" & sID & """ name=""txtSetNoFocus_" & sID & """ type='Hidden' value='" & IIf(mbSetNoFocus, "-1", "0") & "' >")

		sHTML.bAppend("<INPUT id=""txtCurrentClipboard_" & sID & """ name=""txtCurrentClipboard_" & sID & """ type='Hidden' value='1' >")
		sHTML.bAppend("<INPUT id=""txtCurrentKeyCount_" & sID & """ name=""txtCurrentKeyCount_" & sID & """ type='Hidden' value='0' >")

		' -1 when initial text was assigned through sHTMLText, otherwise 0.
		sHTML.bAppend("<INPUT id=""txtUserDefaultText_" & sID & """ name=""txtUserDefaultText_" & sID & """ type='Hidden' value='" & IIf(sHTMLText <> "", "-1", "0") & "' >")
		sHTML.bAppend("<INPUT id=""txtDirty_" & sID & """ name=""txtDirty_" & sID & """ type='Hidden' value='0' >")
		' Empty when the template has no InitHTMLText element. The text is placed unescaped inside
		' a single-quoted value attribute.
		sText = msGetTemplateValue(moClientInfo, "InitHTMLText")

		sHTML.bAppend("<INPUT id=""txtInitHTMLText_" & sID & """ name=""txtInitHTMLText_" & sID & """ type='Hidden' value='" & sText & "' >")

		Return (sHTML.sString)
	End Function
	''' <summary>
	''' Builds a select from one template cell node. The DATA text gives the option values and the
	''' DESC text the labels, both split on ";" and matched by index. DATA "a;b" with DESC "A;B"
	''' gives two options. Any exception, including a missing DATA or DESC child or a DESC list
	''' shorter than DATA, returns an empty string, so the cell stays empty.
	''' </summary>
	Private Function msGetCustomListComboHTML(ByVal oClientInfo As ClientInfo, ByRef oField As XmlNode) As String
		Dim oDescNode As XmlNode
		Dim oDataNode As XmlNode
		Dim oCurrent As XmlNode
		Dim sHTML As FastString = New FastString
		Dim sButtons As String
		Dim sButtonStyle As String
		Dim sScriptID As String
		sButtons = ""

		sButtonStyle = ""
		' This runs before the block-local sID is declared, so it quotes the editor id from the
		' property.
		sScriptID = "'" & sID & "'"

		sButtonStyle = "style='border:1px buttonface solid'" _
		 & " onmouseover=""this.style.border = '1px buttonhighlight outset'; "" " _
		 & " onmouseout=""this.style.border = '1px buttonface solid'; "" " _
		 & " onmousedown=""this.style.border = '1px buttonhighlight inset'; "" " _
		 & " onmouseup=""this.style.border = '1px buttonhighlight outset'; "" " _
		 & " onDragStart=""return(false);"" " _
		 & " onDrag=""return(false);""" _
		 & " "
		Try
			oCurrent = oField
			oDescNode = oCurrent.selectSingleNode("DESC")
			oDataNode = oCurrent.selectSingleNode("DATA")
			Dim sList() As String
			Dim sValues() As String
			Dim iCount As Integer
			Dim sTooltip As String = ""
			' This local shadows the property inside the Try block. It becomes the select's
			' element id, "cbo" followed by the NAME text, or an empty string when there is no
			' NAME.
			Dim sID As String = ""

			sTooltip = ""
			sID = ""
			sList = Split(oDataNode.text, ";")
			sValues = Split(oDescNode.text, ";")

			' oField and oCurrent refer to the same node, so checking one and reading the other
			' reads the same child.
			If Not oField.selectSingleNode("TOOLTIP") Is Nothing Then
				sTooltip = oCurrent.selectSingleNode("TOOLTIP").text
			End If

			If Not oField.selectSingleNode("NAME") Is Nothing Then
				sID = "cbo" & oCurrent.selectSingleNode("NAME").text
			End If

			sHTML.bAppend("<table>")
			sHTML.bAppend("<tr>")
			sHTML.bAppend("<TD COLSPAN='1' >")
			' The client callback receives the quoted editor id and the selected value. Errors
			' thrown in the handler are swallowed on the client.
			sHTML.bAppend("<select id='" & sID & "' onchange=""try{mOnCustomListComboChange(" & sScriptID & ",this[this.selectedIndex].value);}catch(e){}; ")
			' Only the exact id "cboLanguage", that is NAME "Language", also calls
			' mChangeLanguage.
			If sID = "cboLanguage" Then
				sHTML.bAppend(" try{mChangeLanguage(this[this.selectedIndex].value);}catch(e){}; ")
			End If
			sHTML.bAppend("""")
			sHTML.bAppend("            title=""" & gsTranslate(oClientInfo, sTooltip) & """ >")
			' Labels and the tooltip go through gsTranslate, while option values are emitted as
			' written in DATA.
			For iCount = 0 To sList.Length - 1
				sHTML.bAppend("<option value='" & sList(iCount) & "'>" & gsTranslate(oClientInfo, sValues(iCount)) & "</option>")
			Next

			sHTML.bAppend("</select>")

			sHTML.bAppend("</TD>")
			sHTML.bAppend("</tr>")

			sHTML.bAppend("</table>")
			Return sHTML.sString

		Catch ex As Exception
			Return ""
		End Try


	End Function

	''' <summary>
	''' Builds a select from the first CustomListCombo element anywhere in the template, plus an
	''' insert button. The child names here are "Desc" and "Data", and XPath is case-sensitive, so
	''' these are different elements from the upper-case DESC and DATA read by
	''' msGetCustomListComboHTML. Labels are not translated. A missing node or a short label list
	''' returns an empty string.
	''' </summary>
	Private Function msGetCustomSelectHTML(ByVal oClientInfo As ClientInfo) As String
		Dim oDescNode As XmlNode
		Dim oDataNode As XmlNode
		Dim oCurrent As XmlNode
		Dim sHTML As FastString = New FastString
		Dim sButtons As String
		Dim sButtonStyle As String
		Dim sScriptID As String
		sButtons = ""

		sButtonStyle = ""

		sScriptID = "'" & sID & "'"
		sButtonStyle = "style='border:1px buttonface solid'" _
				& " onmouseover=""this.style.border = '1px buttonhighlight outset'; "" " _
				& " onmouseout=""this.style.border = '1px buttonface solid'; "" " _
				& " onmousedown=""this.style.border = '1px buttonhighlight inset'; "" " _
				& " onmouseup=""this.style.border = '1px buttonhighlight outset'; "" " _
				& " onDragStart=""return(false);"" " _
				& " onDrag=""return(false);""" _
		 & " "

		Try
			' moTemplateXML must already be loaded; if it is Nothing, the resulting exception also
			' ends in an empty string.
			oCurrent = moTemplateXML.selectSingleNode("//CustomListCombo")
			oDescNode = oCurrent.selectSingleNode("Desc")
			oDataNode = oCurrent.selectSingleNode("Data")
			Dim sList() As String
			Dim sValues() As String
			Dim iCount As Integer
			sList = Split(oDataNode.text, ";")
			sValues = Split(oDescNode.text, ";")
			sHTML.bAppend("<table>")
			sHTML.bAppend("<tr>")
			sHTML.bAppend("<TD width=100%></TD>")
			sHTML.bAppend("<TD COLSPAN='1'>")
			sHTML.bAppend("<select onchange=""try{mOnCustomListComboSelectChange(" & sScriptID & ",this[this.selectedIndex].value);}catch(e){};"" >")

			For iCount = 0 To sList.Length - 1
				sHTML.bAppend("<option value='" & sList(iCount) & "'>" & sValues(iCount) & "</option>")
			Next

			sHTML.bAppend("</select>")

			sHTML.bAppend("</TD>")
			sHTML.bAppend("<TD COLSPAN='1'>")
			' The insert button calls mOnCustomListComboInsertClick with the quoted editor id.
			sHTML.bAppend("<td><div class=""cbtn"" onClick=""try{mOnCustomListComboInsertClick(" & sScriptID & ");}catch(e){};"" > " _
				 & "<img id='imgCut' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oClientInfo.sWebPageRoot & "/images/textEditor/insertPlaceHolder.gif""  alt=""" & gsTranslate(oClientInfo, "Platzhalter einfügen") & """></div></td>")
			sHTML.bAppend("</tr>")

			sHTML.bAppend("</table>")
			Return sHTML.sString

		Catch ex As Exception
			Return ""
		End Try


	End Function
	''' <summary>
	''' Returns only option tags, which the FontName case places inside its own select. Values come
	''' from the AdditionalFonts Data text and labels from its Desc text, split on ";". With no
	''' AdditionalFonts node the result is an empty string and only the fixed fonts remain.
	''' </summary>
	Private Function msGetAdditionalFontOptions(ByVal oClientInfo As ClientInfo) As String
		Dim oDescNode As XmlNode
		Dim oDataNode As XmlNode
		Dim oCurrent As XmlNode
		Dim sHTML As FastString = New FastString
		Dim sButtons As String
		sButtons = ""

		Try
			oCurrent = moTemplateXML.selectSingleNode("//AdditionalFonts")
			oDescNode = oCurrent.selectSingleNode("Desc")
			oDataNode = oCurrent.selectSingleNode("Data")
			Dim sList() As String
			Dim sValues() As String
			Dim iCount As Integer
			sList = Split(oDataNode.text, ";")
			sValues = Split(oDescNode.text, ";")


			For iCount = 0 To sList.Length - 1
				sHTML.bAppend("<option value='" & sList(iCount) & "'>" & sValues(iCount) & "</option>")
			Next


			Return sHTML.sString

		Catch ex As Exception
			Return ""
		End Try


	End Function

	''' <summary>
	''' Reads every row of tsPlaceholdersSupport and builds two index-aligned ";" lists, then
	''' renders them as a combo with an insert button. Rows (A,a) and (B,b) give "A;B" for the
	''' descriptions and "a;b" for the names, with no leading separator because the first row starts
	''' each list. There is no Try here, so database errors reach the caller.
	''' </summary>
	Private Function msGetSupportPlaceHolderHTML(ByVal oClientInfo As ClientInfo) As String
		Dim sHTML As New FastString
		Dim sButtons As String

		Dim oRs As Recordset
		Dim sButtonStyle As String
		Dim sScriptID As String
		sButtons = ""

		sButtonStyle = ""
		sScriptID = "'" & sID & "'"
		sButtonStyle = "style='border:1px buttonface solid'" _
						 & " onmouseover=""this.style.border = '1px buttonhighlight outset'; "" " _
						  & " onmouseout=""this.style.border = '1px buttonface solid'; "" " _
						  & " onmousedown=""this.style.border = '1px buttonhighlight inset'; "" " _
						  & " onmouseup=""this.style.border = '1px buttonhighlight outset'; "" " _
						  & " onDragStart=""return(false);"" " _
						  & " onDrag=""return(false);""" _
				 & " "
		sScriptID = "'" & sID & "'"
		Dim sPlaceHolderList As String = ""
		Dim sDescList As String = ""
		' No filter and no sort order are passed, so rows arrive in whatever order the data source
		' returns them.
		oRs = grsGetDBRecordset(oClientInfo, "PlaceholderDesc,PlaceholderName", "tsPlaceholdersSupport", "", "", "", wfEnumDataSources.wfDataSourceData)
		Do While Not oRs.EOF
			If sPlaceHolderList = "" Then
				sPlaceHolderList = oRs.Item("PlaceholderDesc").sValue
				sDescList = oRs.Item("PlaceholderName").sValue
			Else
				sPlaceHolderList = sPlaceHolderList & ";" & oRs.Item("PlaceholderDesc").sValue
				sDescList = sDescList & ";" & oRs.Item("PlaceholderName").sValue

			End If
			oRs.MoveNext()
		Loop
		sHTML.bAppend("<table>")
		sHTML.bAppend("<tr>")
		sHTML.bAppend("<TD width=100%></TD>")
		sHTML.bAppend("<TD COLSPAN='1'>")


		' The name list is passed before the description list, with ";" as the separator. A value
		' that itself contains ";" shifts every entry after it.
		sHTML.bAppend(gsWriteListCombo(oClientInfo, "cboSupportPlaceholder_" & sID, _
		 sDescList, sPlaceHolderList, "Style=""width:180px;""", "", ";"))
		sHTML.bAppend("</TD>")
		sHTML.bAppend("<TD COLSPAN='1'>")
		' The button calls mcmdSupportPlaceholder with the quoted editor id.
		sHTML.bAppend("<td><div class=""cbtn"" onClick=""mcmdSupportPlaceholder(" & sScriptID & ")"" > " _
			 & "<img id='imgCut' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oClientInfo.sWebPageRoot & "/images/textEditor/insertPlaceHolder.gif""  alt=""" & gsTranslate(oClientInfo, "Platzhalter einfügen") & """></div></td>")
		sHTML.bAppend("</tr>")

		sHTML.bAppend("</table>")
		Return sHTML.sString

	End Function

	''' <summary>
	''' Builds the general placeholder combo. By default it reads rows marked Displayed = -1; with
	''' bOnlyForNewsletter it reads rows marked Newsletter = -1. Both queries sort by
	''' PlaceholderDesc. A row is listed only when gbModuleAvailable accepts its partner and module.
	''' </summary>
	Private Function msGetGeneralPlaceHolderHTML(ByVal oClientInfo As ClientInfo, Optional ByVal bOnlyForNewsletter As Boolean = False) As String
		Dim sHTML As New FastString

		Dim oRs As Recordset
		Dim sButtonStyle As String
		Dim sScriptID As String
		Dim bAlreadyAvailable As Boolean
		Dim sCBOValue As String
		sCBOValue = ""

		sButtonStyle = ""
		sScriptID = "'" & sID & "'"
		sButtonStyle = "style='border:1px buttonface solid'" _
						 & " onmouseover=""this.style.border = '1px buttonhighlight outset'; "" " _
						  & " onmouseout=""this.style.border = '1px buttonface solid'; "" " _
						  & " onmousedown=""this.style.border = '1px buttonhighlight inset'; "" " _
						  & " onmouseup=""this.style.border = '1px buttonhighlight outset'; "" " _
						  & " onDragStart=""return(false);"" " _
						  & " onDrag=""return(false);""" _
				 & " "
		sScriptID = "'" & sID & "'"

		If Not bOnlyForNewsletter Then
			oRs = grsGetDBRecordset(oClientInfo, "PlaceholderDesc,PlaceholderType,PartnerID,ModuleID", "tsPlaceholders", "Displayed = -1", "", "PlaceholderDesc", wfEnumDataSources.wfDataSourceData)

			sCBOValue = ""

			Do While Not oRs.EOF
				bAlreadyAvailable = False
				If gbModuleAvailable(oClientInfo, oRs.Item("PartnerID").sValue, oRs.Item("ModuleID").sValue) = True Then
					' The empty Then branch means that only types 1, -1, 2 and 3 are listed. Any
					' other type sets bAlreadyAvailable and is skipped, for example type 4.
					If oRs.Fields("PlaceholderType").lValue = 1 _
									Or oRs.Fields("PlaceholderType").lValue = -1 _
									Or oRs.Fields("PlaceholderType").lValue = 2 _
									Or oRs.Fields("PlaceholderType").lValue = 3 Then
					Else
						bAlreadyAvailable = True
					End If

					If Not bAlreadyAvailable Then
						If sCBOValue = "" Then
							sCBOValue = gsTranslate(oClientInfo, oRs.Fields("PlaceholderDesc").sValue)
						Else
							' Translated descriptions are joined with ";". The first listed row
							' starts the string without a separator.
							sCBOValue = sCBOValue & ";" & gsTranslate(oClientInfo, oRs.Fields("PlaceholderDesc").sValue)
						End If
					End If

				End If
				oRs.MoveNext()
			Loop
		ElseIf bOnlyForNewsletter Then
			oRs = grsGetDBRecordset(oClientInfo, "PlaceholderDesc,PlaceholderType,PartnerID,ModuleID", "tsPlaceholders", "Newsletter = -1", "", "PlaceholderDesc", wfEnumDataSources.wfDataSourceData)

			sCBOValue = ""

			Do While Not oRs.EOF
				bAlreadyAvailable = False
				' The newsletter query applies no type filter, only the module check.
				If gbModuleAvailable(oClientInfo, oRs.Item("PartnerID").sValue, oRs.Item("ModuleID").sValue) Then

					If sCBOValue = "" Then
						sCBOValue = gsTranslate(oClientInfo, oRs.Fields("PlaceholderDesc").sValue)
					Else
						sCBOValue = sCBOValue & ";" & gsTranslate(oClientInfo, oRs.Fields("PlaceholderDesc").sValue)
					End If

				End If
				oRs.MoveNext()
			Loop
		End If

		sHTML.bAppend("<table>")
		sHTML.bAppend("<tr>")
		sHTML.bAppend("<TD 1width=100%></TD>")
		sHTML.bAppend("<TD COLSPAN='1'>")


		' The same translated list is passed as both values and labels, so the selected value is
		' the translated description.
		sHTML.bAppend(gsWriteListCombo(oClientInfo, "cboPlaceholder_" & sID, _
		 sCBOValue, sCBOValue, "Style=""width:180px;""", "", ";"))
		sHTML.bAppend("</TD>")
		sHTML.bAppend("<TD height='10' COLSPAN='1'>")
		' The button calls mcmdPlaceholder with the quoted editor id.
		sHTML.bAppend("<td><div class=""cbtn"" onClick=""mcmdPlaceholder(" & sScriptID & ")"" > " _
			 & "<img id='imgCut' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oClientInfo.sWebPageRoot & "/images/textEditor/insertPlaceHolder.gif""  alt=""" & gsTranslate(oClientInfo, "Platzhalter einfügen") & """></div></td>")
		sHTML.bAppend("</tr>")

		sHTML.bAppend("</table>")
		Return sHTML.sString

	End Function
	''' <summary>
	''' Loads moTemplateXML either from the default file or from the template row named
	''' msTemplateName. It returns False only when the database-sourced XML or its file fails to
	''' load and the parse reason has been logged. An exception is logged and still returns True.
	''' The default-file branch does not check the result of load.
	''' </summary>
	Private Function mbLoadTemplateXML(ByVal oClientinfo As ClientInfo) As Boolean
		Try
			If UCase(msTemplateName) = "DEFAULT" Or msTemplateName = "" Then
				Dim sFileName As String
				sFileName = ""
				sFileName = oClientinfo.sAppPath & "/ie50/system/tools/TextEdit/defaultEditorTemplate.xml"
				moTemplateXML = New XmlDocument
				moTemplateXML.load(sFileName)
			Else
				moTemplateXML = New XmlDocument
				' The name is passed through gsStr2Sql before it is joined into the filter. The
				' column value replaces msTemplateXML.
				msTemplateXML = gsGetDBValue(oClientinfo, "TemplateXML", "tsTextEditorTemplates", "TemplateName=" & gsStr2Sql(msTemplateName), "", wfEnumDataSources.wfDataSourceData)

				' The first character decides the source: "<" means inline XML, anything else is a
				' file path relative to the application path.
				If Left(msTemplateXML, 1) = "<" Then
					If Not moTemplateXML.loadXML(msTemplateXML) Then
						oClientinfo.LogSysEvent(vbCrLf & moTemplateXML.parseError.reason)
						Return False
					End If
				Else
					If Not moTemplateXML.load(oClientinfo.sAppPath & "/" & msTemplateXML) Then
						oClientinfo.LogSysEvent(vbCrLf & moTemplateXML.parseError.reason)
						Return False
					End If
				End If

			End If
		Catch ex As Exception
			oClientinfo.LogSysEvent("wfAspControls.wfTextEdit.mbLoadTemplateXML:" & ex.Message)

		End Try

		Return True
	End Function
	''' <summary>
	''' Reports whether the first element with this name anywhere in the template holds a value that
	''' gbCBool accepts as true. A missing element or any exception falls through to the default
	''' False. The template is loaded first if it is not loaded yet.
	''' </summary>
	Private Function mbCkeckTemplateValue(ByVal oClientinfo As ClientInfo, ByVal sPropertyName As String) As Boolean
		sNames = sNames & "<" & sPropertyName & ">-1</" & sPropertyName & ">"

		Try
			If moTemplateXML Is Nothing Then
				mbLoadTemplateXML(oClientinfo)
			End If
			' selectSingleNode returns Nothing for an absent element, and reading .text then
			' throws. The empty Catch turns that into False.
			If gbCBool(moTemplateXML.selectSingleNode("//" & sPropertyName).text) Then
				Return True
			End If
		Catch ex As Exception

		End Try
	End Function
	''' <summary>
	''' Returns the text of the first element with this name anywhere in the template, or an empty
	''' string when it is absent or the lookup throws.
	''' </summary>
	Private Function msGetTemplateValue(ByVal oClientInfo As ClientInfo, ByVal sPropertyName As String) As String
		Dim sValue As String = ""
		If moTemplateXML Is Nothing Then
			mbLoadTemplateXML(oClientInfo)
		End If
		Try
			sValue = moTemplateXML.selectSingleNode("//" & sPropertyName).text
		Catch ex As Exception
			sValue = ""

		End Try
		Return sValue

	End Function

	''' <summary>
	''' Walks each wfDialogRow child of the template root and emits one TR per row, with its STYLE
	''' and CLASS attributes. It emits one TD per child element, with COLSPAN, STYLE, CLASS and
	''' WIDTH. TYPE BUTTON cells are built from EVENT, IMAGESRC and TOOLTIP; other types are passed
	''' to msGetObjectHTML.
	''' </summary>
	Private Function mfsRenderHTMLFromTemplate(ByVal oClientInfo As ClientInfo) As FastString
		Dim oChildRow As XmlNode
		Dim oChild As XmlNode
		Dim oNodeList As XmlNodeList
		Dim oChildList As XmlNodeList
		Dim sHTML As New FastString
		Dim sRowStyle As String
		Dim sRowCSSClass As String
		Dim sColSpan As String
		Dim sColStyle As String

		Dim sColClass As String

		Dim sColWidth As String
		Dim sButtonEvent As String
		Dim sButtonImage As String
		Dim sButtonTooltip As String
		Dim sButtonStyle As String
		If moTemplateXML Is Nothing Then
			' When a first load reports failure, Nothing is returned instead of markup.
			If Not mbLoadTemplateXML(oClientInfo) Then
				Return Nothing
			End If
		End If
		' The template is loaded again unconditionally and this result is not checked, so every
		' render works on a freshly loaded document.
		Call mbLoadTemplateXML(oClientInfo)
		oNodeList = moTemplateXML.documentElement.selectNodes("wfDialogRow")
		For Each oChildRow In oNodeList
			sColStyle = ""
			sColClass = ""
			' Despite the names, sColStyle and sColClass hold the row's attributes, while
			' sRowStyle and sRowCSSClass below hold each cell's attributes.
			If Not oChildRow.getAttribute("STYLE") Is Nothing Then
				sColStyle = oChildRow.getAttribute("STYLE").ToString
			End If
			If Not oChildRow.getAttribute("CLASS") Is Nothing Then
				sColClass = oChildRow.getAttribute("CLASS").ToString
			End If
			sHTML.bAppend("<TR style='" & sColStyle & "' " _
									& " class='" & sColClass & "'  " _
									& ">")
			oChildList = oChildRow.childNodes
			For Each oChild In oChildList

				sRowStyle = ""
				sRowCSSClass = ""
				sColSpan = ""
				sColWidth = ""
				' A missing attribute leaves an empty value, which still produces the attribute,
				' for example colspan= with nothing after it.
				If Not oChild.getAttribute("COLSPAN") Is Nothing Then
					sColSpan = oChild.getAttribute("COLSPAN").ToString
				End If
				If Not oChild.getAttribute("STYLE") Is Nothing Then
					sRowStyle = oChild.getAttribute("STYLE").ToString
				End If
				If Not oChild.getAttribute("CLASS") Is Nothing Then
					sRowCSSClass = oChild.getAttribute("CLASS").ToString
				End If
				If Not oChild.getAttribute("WIDTH") Is Nothing Then
					sColWidth = oChild.getAttribute("WIDTH").ToString
				End If

				' TYPE is read without a Nothing check, so every cell element needs a TYPE child.
				If oChild.selectSingleNode("TYPE").text = "BUTTON" Then


					sButtonEvent = ""
					sButtonImage = ""
					sButtonTooltip = ""

					If Not oChild.selectSingleNode("EVENT") Is Nothing Then
						sButtonEvent = oChild.selectSingleNode("EVENT").text
					End If

					If Not oChild.selectSingleNode("IMAGESRC") Is Nothing Then
						sButtonImage = oChild.selectSingleNode("IMAGESRC").text
					End If
					If Not oChild.selectSingleNode("TOOLTIP") Is Nothing Then
						sButtonTooltip = oChild.selectSingleNode("TOOLTIP").text
					End If
					sButtonStyle = ""
					' The same custom-or-default button style rule as in sGetHTML applies to
					' template buttons.
					If msCustomButtonStyle <> "" Then
						sButtonStyle = msCustomButtonStyle
					Else
						sButtonStyle = "style='border:1px buttonface solid'" _
									& " onmouseover=""this.style.border = '1px buttonhighlight outset'; "" " _
									& " onmouseout=""this.style.border = '1px buttonface solid'; "" " _
									& " onmousedown=""this.style.border = '1px buttonhighlight inset'; "" " _
									& " onmouseup=""this.style.border = '1px buttonhighlight outset'; "" " _
									& " onDragStart=""return(false);"" " _
									& " onDrag=""return(false);""" _
							 & " "
					End If
					sHTML.bAppend("<TD colspan=" & sColSpan _
								 & "  style='" & sRowStyle & "'" _
								& " class='" & sRowCSSClass & "'" _
								 & " width='" & sColWidth & "' " _
								 & ">")
					' EVENT is inserted as raw attribute text, with "$ID$" replaced by the
					' unquoted id in a case-sensitive match. onClick="mDo('$ID$')" with id ed1
					' becomes onClick="mDo('ed1')", so the template itself must supply the quotes.
					sHTML.bAppend("<div class=""cbtn"" " & Replace(sButtonEvent, "$ID$", sID, False) & " > " _
									 & "<img id='imgCut' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oClientInfo.sWebPageRoot & "/" & sButtonImage & """ " _
									 & " alt=""" & gsTranslate(oClientInfo, sButtonTooltip) & """></div>")
					sHTML.bAppend("</TD>")




				Else
					sHTML.bAppend("<TD colspan=" & sColSpan _
												 & "  style='" & sRowStyle & "' " _
												& "  class='" & sRowCSSClass & "' " _
												 & " width='" & sColWidth & "' " _
												 & ">")

					' The cell node is passed along so that CustomListCombo can read its DATA,
					' DESC, NAME and TOOLTIP children.
					sHTML.bAppend(msGetObjectHTML(oClientInfo, oChild.selectSingleNode("TYPE").text, "", oChild))
					sHTML.bAppend("</TD>")

				End If
			Next
			sHTML.bAppend("</TR>")
		Next
		Return sHTML

	End Function
	''' <summary>
	''' Maps a template TYPE name to its control markup by exact, case-sensitive match. An unknown
	''' name returns an empty string. Most buttons call a client function with the quoted editor id,
	''' and many go through cmdExec with a command name. sTagsAdd is not read in the shown body.
	''' </summary>
	Private Function msGetObjectHTML(ByVal oclientinfo As ClientInfo, ByVal sTypeName As String, Optional ByVal sTagsAdd As String = "", Optional ByRef oField As XmlNode = Nothing) As String
		Dim sHTML As New FastString
		Dim bIsIE As Boolean
		Dim sID As String
		Dim sButtonStyle As String

		bIsIE = gbIsIE(oclientinfo)

		' This local sID holds the quoted form and shadows the property, so the property is
		' reached through Me.
		sID = "'" & Me.sID & "'"
		sButtonStyle = ""
		If msCustomButtonStyle <> "" Then
			sButtonStyle = msCustomButtonStyle
		Else
			sButtonStyle = "style='border:1px buttonface solid'" _
					 & " onmouseover=""this.style.border = '1px buttonhighlight outset'; "" " _
					 & " onmouseout=""this.style.border = '1px buttonface solid'; "" " _
					 & " onmousedown=""this.style.border = '1px buttonhighlight inset'; "" " _
					 & " onmouseup=""this.style.border = '1px buttonhighlight outset'; "" " _
							  & " onDragStart=""return(false);"" " _
							  & " onDrag=""return(false);""" _
			 & " "
		End If
		Select Case sTypeName
			Case "FontName"
				' The first option is a caption. After each choice the handler resets
				' selectedIndex to 0, so the caption shows again and the same font can be picked
				' twice.
				sHTML.bAppend("<select style='width:100px' onchange=""cmdExec(" & sID & ",'fontname',this[this.selectedIndex].value);this.selectedIndex=0;"">" _
								 & "<option selected>" & gsTranslate(oclientinfo, "Schriftart") & "</option>" _
								 & "<option value=""Arial,sans-serif"">Arial </option>" _
								 & "<option value=""Arial Black"">Arial Black</option>" _
								 & "<option value=""Arial Narrow"">Arial Narrow</option>" _
								 & "<option value=""Comic Sans MS"">Comic Sans MS</option>" _
								 & "<option value=""Courier New"">Courier New</option>" _
								 & "<option value=""System"">System</option>" _
								 & "<option value=""Tahoma"">Tahoma</option>" _
								 & "<option value=""Times New Roman"">Times New Roman</option>" _
								 & "<option value=""Verdana"">Verdana</option>" _
								 & "<option value=""Wingdings"">Wingdings</option>")
				' With AppendPrintFormFonts set, every tdPrintFormFonts row is appended after the
				' fixed fonts, using FontName as the value and FontDesc as the label. The
				' template's additional fonts follow after those.
				If mbCkeckTemplateValue(oclientinfo, "AppendPrintFormFonts") Then
					Dim oPrintFonts As Recordset
					oPrintFonts = grsGetDBRecordsetDirect(oclientinfo, "SELECT * FROM tdPrintFormFonts")
					Do While Not oPrintFonts.EOF
						sHTML.bAppend("<option value='" & oPrintFonts.Item("FontName").sValue & "'>" & oPrintFonts.Item("FontDesc").sValue & "</option>")
						oPrintFonts.MoveNext()
					Loop
				End If
				sHTML.bAppend(msGetAdditionalFontOptions(oclientinfo))
				sHTML.bAppend("</select>")

			Case "FontSize"
				' Values 1 to 6 are passed to the fontsize command. The point sizes appear only in
				' the labels.
				sHTML.bAppend("<select  style='width:80px' onchange=""cmdExec(" & sID & ",'fontsize',this[this.selectedIndex].value);this.selectedIndex=0;""><option selected>" & gsTranslate(oclientinfo, "Größe") & "</option>" _
								  & "<option value=""1"">1(8pt)</option>" _
								  & "<option value=""2"">2(10pt)</option>" _
								  & "<option value=""3"">3(12pt)</option>" _
								  & "<option value=""4"">4(14pt)</option>" _
								  & "<option value=""5"">5(18pt)</option>" _
								  & "<option value=""6"">6(24pt)</option></select>")

			Case "FontStyles"
				Dim sText As String

				sText = gsTranslate(oclientinfo, "Formatvorlage")
				' Apart from "Normal", each formatBlock value is the translated label itself, so
				' the value sent to the command depends on the translation.
				sHTML.bAppend("<select  style='width:100px' onchange=""cmdExec(" & sID & ",'formatBlock',this[this.selectedIndex].value);this.selectedIndex=0"">")
				sHTML.bAppend("<option selected>" & sText & "</option>")
				sHTML.bAppend("<option value=""Normal"">Normal</option>")

				sText = gsTranslate(oclientinfo, "Überschrift 1")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")
				sText = gsTranslate(oclientinfo, "Überschrift 2")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")
				sText = gsTranslate(oclientinfo, "Überschrift 3")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")
				sText = gsTranslate(oclientinfo, "Überschrift 4")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")
				sText = gsTranslate(oclientinfo, "Überschrift 5")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")

				sText = gsTranslate(oclientinfo, "Adresse")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")


				sText = gsTranslate(oclientinfo, "Formatiert")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")
				sText = gsTranslate(oclientinfo, "Aufzählung")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")
				sText = gsTranslate(oclientinfo, "Nummerierte Liste")
				sHTML.bAppend("<option value=""" & sText & """>" & sText & "</option>")

				sHTML.bAppend("</select>")
			Case "PlaceHolders"
				' Passes False, so this control lists the Displayed placeholders rather than the
				' newsletter set.
				sHTML.bAppend(msGetGeneralPlaceHolderHTML(oclientinfo, False))

			Case "SupportPlaceHolders"
				sHTML.bAppend(msGetSupportPlaceHolderHTML(oclientinfo))
			Case "CustomSelect"
				sHTML.bAppend(msGetCustomSelectHTML(oclientinfo))
			Case "CustomListCombo"
				sHTML.bAppend(msGetCustomListComboHTML(oclientinfo, oField))

			Case "New"
				' The second argument false is passed unchanged to mNew.
				sHTML.bAppend("<div class=""cbtn"" onClick=""mNew(" & sID & ",false)"" > " _
					& "<img id='imgNew' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/newdoc.gif""  alt=""" & gsTranslate(oclientinfo, "Neu") & """></div>")

			Case "Undo"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'Undo')"" > " _
				  & "<img id='imgUndo' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/undo.gif""  alt=""" & gsTranslate(oclientinfo, "Rückgängig") & """></div>")

			Case "Redo"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'Redo')"" > " _
				  & "<img id='imgRedo' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/redo.gif""  alt=""" & gsTranslate(oclientinfo, "Wiederherstellen") & """></div>")

			Case "Cut"

				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'cut')"" > " _
				  & "<img id='imgCut' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/cut.gif""  alt=""" & gsTranslate(oclientinfo, "Ausschneiden") & """></div>")

			Case "Copy"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'copy')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgCopy' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/copy.gif""  alt=""" & gsTranslate(oclientinfo, "Kopieren") & """></div>")
			Case "Paste"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'paste')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgPaste' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/paste.gif""  alt=""" & gsTranslate(oclientinfo, "Einfügen") & """></div>")

			Case "Bold"
				' The Bold and Italic image paths go through gsTranslateImage, unlike the other
				' buttons.
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'bold')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgBold' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & gsTranslateImage(oclientinfo, "/images/textEditor/Bold_eng.gif") & """  alt=""" & gsTranslate(oclientinfo, "Fett") & """></div>")
			Case "Italic"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'italic')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgItalic' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & gsTranslateImage(oclientinfo, "/images/textEditor/Italic_eng.gif") & """  alt=""" & gsTranslate(oclientinfo, "Kursiv") & """></div>")
			Case "Underline"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'underline')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgunderline' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/underline.gif""  alt=""" & gsTranslate(oclientinfo, "Unterstrichen") & """></div>")
			Case "JustifyLeft"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'justifyleft')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgjustifyleft' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/justifyleft.gif""  alt=""" & gsTranslate(oclientinfo, "Ausrichtung links") & """></div>")

			Case "JustifyCenter"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'justifycenter')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgjustifycenter' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/justifycenter.gif""  alt=""" & gsTranslate(oclientinfo, "Ausrichtung Mitte") & """></div>")

			Case "JustifyRight"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'justifyright')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgjustifyright' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/justifyright.gif""  alt=""" & gsTranslate(oclientinfo, "Ausrichtung rechts") & """></div>")

			Case "JustifyBlock"
				sHTML.bAppend("<div class=""cbtn"" onClick=""mJustifyBlock(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgjustifyblock' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/justifyblock.gif""  alt=""" & gsTranslate(oclientinfo, "Ausrichtung block") & """></div>")

			Case "InsertOrderedList"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'insertorderedlist')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imginsertorderedlist' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/insertorderedlist.gif""  alt=""" & gsTranslate(oclientinfo, "Geordnete Liste") & """></div>")
			Case "Outdent"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'outdent')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgOutdent' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/Outdent.gif""  alt=""" & gsTranslate(oclientinfo, "Einzug verkleinern") & """></div>")

			Case "Indent"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""cmdExec(" & sID & ",'indent')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgindent' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/indent.gif""    alt=""" & gsTranslate(oclientinfo, "Einzug vergrößern") & """></div>")

			Case "InsertUnOrderedList"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""cmdExec(" & sID & ",'insertunorderedlist')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imginsertunorderedlist' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/insertunorderedlist.gif""  alt=""" & gsTranslate(oclientinfo, "Ungeordnete Liste") & """></div>")

			Case "ForeColor"
				sHTML.bAppend("<div class=""cbtn"" onClick=""foreColor(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgfontColor' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/fontcolor.gif""  alt=""" & gsTranslate(oclientinfo, "Zeichenfarbe") & """></div>")
			Case "BackColor"
				sHTML.bAppend("<div class=""cbtn"" onClick=""backColor(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgbackColor' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/colorpen.gif""  alt=""" & gsTranslate(oclientinfo, "Hintergrundfarbe") & """></div>")

			Case "VerticalMode"
				sHTML.bAppend("<div class=""cbtn"" onClick=""mVerticalMode(" & sID & ",'Right')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgveticalModeRight' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/verticalModeRight.gif""  alt=""" & gsTranslate(oclientinfo, "Vertikalschrift") & """></div>")

			Case "SuperScript"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'SuperScript')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgSuperScript' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/SuperScript.gif""  alt=""" & gsTranslate(oclientinfo, "Hochstellen") & """></div>")

			Case "SubScript"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'SubScript')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgSubScript' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/SubScript.gif""  alt=""" & gsTranslate(oclientinfo, "Tiefstellen") & """></div>")

			Case "Tables"
				' mInsertTable receives the quoted id and the numbers 3 and 3.
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""mInsertTable(" & sID & ",3,3)""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imginserttable' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/inserttable.gif""  alt=""" & gsTranslate(oclientinfo, "Tabelle einfügen") & """></TD>")

			Case "Frames"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""mInsertFrame(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imginsertFrame' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/insertFrame.gif""  alt=""" & gsTranslate(oclientinfo, "Textrahmen einfügen") & """></div>")

			Case "CreateLink"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""createLink(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgcreateLink' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/link.gif""  alt=""" & gsTranslate(oclientinfo, "markierten Text zu Hyperlink") & """></div>")

			Case "SearchText"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""gsSearchText(" & sID & ")""   onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgsearch' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/Search.gif""  alt=""" & gsTranslate(oclientinfo, "Inhalt suchen") & """></div>")

			Case "Save"
				' The Save button is emitted only for IE. For other browsers this type produces an
				' empty cell.
				If bIsIE Then
					sHTML.bAppend("<DIV class=""cbtn"" onClick=""Save(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgsave' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/Save.gif""  alt=""" & gsTranslate(oclientinfo, "Inhalt lokal speichern") & """></div>")
				End If

			Case "InsertDocument"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""mInsertDocument(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imginsertdocument' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/insertdocument.gif""  alt=""" & gsTranslate(oclientinfo, "Dokument einfügen") & """></div>")

			Case "InsertPublicDocument"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""mInsertPublicDocument(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imginsertpublicdocument' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/insertdocument.gif""  alt=""" & gsTranslate(oclientinfo, "Öffenliches Dokument einfügen") & """></div>")

			Case "PublishDocuments"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""mPublishDocuments(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgdocumentspreview' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/documentspreview.gif""  alt=""" & gsTranslate(oclientinfo, "Voransicht mit Dokumenten") & """></div>")
			Case "ResetFormat"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""mResetFormat(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgunderline' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/formatReset.gif""  alt=""" & gsTranslate(oclientinfo, "Alle Formatierungen entfernen") & """></div>")
			Case "SpellCheck"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""mSwitchSpellCheckMode(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgspellcheck' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/spellcheck.gif""  alt=""" & gsTranslate(oclientinfo, "Rechtschreibprüfung") & """></div>")

			Case "HTMLView"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""setMode(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imghtmlView' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/htmlView.gif""  alt=""" & gsTranslate(oclientinfo, "Wechsel HTML/Text Ansicht") & """></div>")

			Case "TextComponents"
				sHTML.bAppend("<DIV class=""cbtn"" onClick=""mInsertTextComponent(" & sID & ")""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgTextComponent' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/TextComponent.gif""  alt=""" & gsTranslate(oclientinfo, "Textbaustein einfügen") & """></div>")
			Case "100Percent"
				' Emits a spacer cell that fills the remaining width of the toolbar row.
				sHTML.bAppend("<td width='100%'></td>")
			Case "PasteFF"
				sHTML.bAppend("<div class=""cbtn"" onClick=""cmdExec(" & sID & ",'pasteFF')""  onmousedown=""button_down(this);"" onmouseup=""button_up(this);""><img id='imgPaste' hspace=""1"" vspace=1 align=absmiddle " & sButtonStyle & " src=""" & oclientinfo.sWebPageRoot & "/images/textEditor/pasteFF.gif""  alt=""" & gsTranslate(oclientinfo, "Seitenumbruch einfügen") & """></div>")

		End Select
		Return sHTML.sString


	End Function


	''' <summary>
	''' Stores the id and client information that every other member uses. sHTMLText writes through
	''' moClientInfo, so it can only be assigned after construction.
	''' </summary>
	Sub New(ByVal oClientInfo As ClientInfo, ByVal sID As String)
		msID = sID
		moClientInfo = oClientInfo
	End Sub

End Class
