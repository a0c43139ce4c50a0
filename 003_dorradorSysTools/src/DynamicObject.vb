' Implements a bag of loosely typed values keyed by name. DynamicObjectProperty holds one
' name/value pair, and DynamicObject keeps these pairs in a Collection that is created lazily.
' Values go in through Prop, through gbNew from the child elements of an XML document, or by
' copying another object. They come out raw through vntProp and oProp, or through the typed
' getters, which all read through vntProp and then coerce the value. goGetGenericDictionary and
' gsGetJSONString turn the object, including nested DynamicObject values, into a dictionary or
' JSON text. mcol stays Nothing until the first write, and every reader treats that state as
' empty.
Imports Newtonsoft.Json

''' <summary>
''' One named entry: sName is the key it is stored under, and vntValue may hold any value, including
''' another DynamicObject.
''' </summary>
Public Class DynamicObjectProperty
  Public sName As String
  Public vntValue As Object
End Class

Public Class DynamicObject
  Implements System.Collections.IEnumerable
  ''' <summary>
  ''' When True, vntProp throws for a missing property if no default object was supplied. The typed
  ''' getters pass boxed value-type defaults, which are never Nothing, so they do not reach that
  ''' throw.
  ''' </summary>
  Public bRaiseError As Boolean
  ''' <summary>
  ''' Created by the first Prop assignment or enumeration, and set back to Nothing by gbClear.
  ''' </summary>
  Private mcol As Collection

  Public Function bPropExists(sProperty As String) As Boolean
    If mcol Is Nothing = True Then Return False
    Return mcol.bItemExists(sProperty)
  End Function

  ''' <summary>
  ''' Marked Default, so obj(name) reads a Decimal; it delegates with type checking off.
  ''' </summary>
  Default Public ReadOnly Property cProp(sProperty As String, Optional ByVal cDefault As Decimal = 0) As Decimal
    Get
      Return cProp(sProperty, cDefault, False)
    End Get
  End Property

  Default Public ReadOnly Property cProp(sProperty As String, cDefault As Decimal, bCheckType As Boolean) As Decimal
    Get
      Dim vntValue As Object

      ' Because cDefault is passed on, a missing property yields cDefault. A value that IsNull
      ' reports as null gives 0, and a non-numeric value gives cDefault only with bCheckType,
      ' otherwise 0. With cDefault 5: missing gives 5, "abc" gives 0 (or 5 with bCheckType), and
      ' "12.5" gives 12.5.
      vntValue = vntProp(sProperty, cDefault)
      If IsNull(vntValue) = True Then
        Return 0
      Else
        If IsNumeric(vntValue) = False Then
          If bCheckType = True Then
            Return cDefault
          Else
            Return 0
          End If
        Else
          Return CDec(vntValue)
        End If
      End If
    End Get
  End Property


  Public ReadOnly Property dProp(sProperty As String, Optional ByVal dDefault As Double = 0) As Double
    Get
      Return dProp(sProperty, dDefault, False)
    End Get
  End Property

  Public ReadOnly Property dProp(sProperty As String, dDefault As Double, bCheckType As Boolean) As Double
    Get
      Dim vntValue As Object

      ' Follows the same rules as cProp but converts with CDbl.
      vntValue = vntProp(sProperty, dDefault)
      If IsNull(vntValue) = True Then
        Return 0
      Else
        If IsNumeric(vntValue) = False Then
          If bCheckType = True Then
            Return dDefault
          Else
            Return 0
          End If
        Else
          Return CDbl(vntValue)
        End If
      End If
    End Get
  End Property

  Public ReadOnly Property dtProp(sProperty As String, Optional ByVal dtDefault As Date = Nothing) As Date
    Get
      Return dtProp(sProperty, dtDefault, False)
    End Get
  End Property

  Public ReadOnly Property dtProp(sProperty As String, dtDefault As Date, bCheckType As Boolean) As Date
    Get
      Dim vntValue As Object

      vntValue = vntProp(sProperty, dtDefault)
      ' Validity is decided only by gbDate. A rejected value gives dtDefault with bCheckType,
      ' otherwise Nothing, which for a Date is Date.MinValue.
      If Not gbDate(vntValue) Then
        If bCheckType = True Then
          Return dtDefault
        Else
          Return Nothing
        End If
      Else
        Return CDate(vntValue)
      End If
    End Get
  End Property

  Public ReadOnly Property dtDateOrTimeProp(sProperty As String) As Date
    Get
      Dim vntValue As Object

      vntValue = vntProp(sProperty, Date.MinValue)
      ' Accepts anything gbDate or gbTime accepts and returns the full CDate result, date part
      ' included; anything else gives Date.MinValue.
      If Not gbDate(vntValue) AndAlso Not gbTime(vntValue) Then Return Nothing

      Return CDate(vntValue)
    End Get
  End Property

  Public ReadOnly Property dtTimeProp(sProperty As String, Optional ByVal dtDefault As Date = Nothing) As Date
    Get
      Dim vntValue As Object, dtValue As Date

      vntValue = vntProp(sProperty, dtDefault)
      If IsNull(vntValue) Then
        Return Nothing
      Else
        ' A value that is neither a date nor a time falls back to dtDefault, so the default
        ' supplies the time.
        If gbDate(vntValue) OrElse gbTime(vntValue, True) Then dtValue = CDate(vntValue) Else dtValue = dtDefault
        ' Keeps only the time of day on Date.MinValue. A stored value carrying 14:30 comes back as
        ' Date.MinValue plus 14:30, whatever its date.
        Return Date.MinValue.Add(dtValue.TimeOfDay)
      End If
    End Get
  End Property

  'Get property
  Public ReadOnly Property lProp(sProperty As String, Optional ByVal lDefault As Integer = 0) As Integer
    Get
      Return lProp(sProperty, lDefault, False)
    End Get
  End Property

  Public ReadOnly Property lProp(sProperty As String, lDefault As Integer, bCheckType As Boolean) As Integer
    Get
      Dim vntValue As Object
      vntValue = vntProp(sProperty, lDefault)
      If IsNull(vntValue) = True Then
        Return 0
      ElseIf CStr(vntValue) = "True" Then
        Return -1
      ElseIf CStr(vntValue) = "Wahr" Then
        Return -1

      ElseIf LCase(CStr(vntValue)) = "on" Then
        Return -1
      Else
        If IsNumeric(vntValue) = False Then
          If bCheckType = True Then
            Return lDefault
          Else
            Return 0
          End If
        Else
          Return CInt(vntValue)
        End If
      End If
    End Get
  End Property

  Public ReadOnly Property qProp(sProperty As String, Optional ByVal qDefault As Int64 = 0) As Int64
    Get
      Return qProp(sProperty, qDefault, False)
    End Get
  End Property

  Public ReadOnly Property qProp(sProperty As String, qDefault As Int64, bCheckType As Boolean) As Int64
    Get
      Dim vntValue As Object
      ' Uses the same spellings and fallbacks as lProp, but converts with CLng to a 64-bit result.
      vntValue = vntProp(sProperty, qDefault)
      If IsNull(vntValue) = True Then
        Return 0
      ElseIf CStr(vntValue) = "True" Then
        Return -1
      ElseIf CStr(vntValue) = "Wahr" Then
        Return -1

      ElseIf LCase(CStr(vntValue)) = "on" Then
        Return -1
      Else
        If IsNumeric(vntValue) = False Then
          If bCheckType = True Then
            Return qDefault
          Else
            Return 0
          End If
        Else
          Return CLng(vntValue)
        End If
      End If
    End Get
  End Property

  'Get property
  Public ReadOnly Property bProp(sProperty As String, Optional ByVal bDefault As Boolean = False) As Boolean
    Get
      Dim vntValue As Object

      ' A missing property yields bDefault boxed, whose text "True" or "False" then takes the same
      ' path. Null and empty text give False before gbCBool decides the rest.
      vntValue = vntProp(sProperty, bDefault)
      If IsNull(vntValue) = True Then
        Return False
      ElseIf CStr(vntValue) = "" Then
        Return False
      ElseIf CStr(vntValue) = "True" Then
        Return True
      ElseIf CStr(vntValue) = "Wahr" Then
        Return True

      Else
        Return gbCBool(vntValue)
      End If
    End Get
  End Property

  Public ReadOnly Property lPropertyCount As Integer
    Get
      Dim lProperties As Integer
      If mcol Is Nothing = True Then
      Else
        lProperties = mcol.Count
      End If
      Return lProperties
    End Get
  End Property

  Public ReadOnly Property oProperty(lProperty As Integer) As DynamicObjectProperty
    Get
      If mcol Is Nothing = True Then Return Nothing
      ' Any failure, such as an index outside the collection, leaves the result Nothing. Callers
      ' in this class index from 0 to lPropertyCount - 1.
      On Error Resume Next
      Return DirectCast(mcol(lProperty), DynamicObjectProperty)
    End Get
  End Property

  'Add or set property
  Public WriteOnly Property Prop(sProperty As String) As Object
    Set(ByVal Value As Object)
      Dim oProperty As DynamicObjectProperty

      If mcol Is Nothing = True Then mcol = New Collection
      ' An existing name is updated in place, so its entry object stays the same; a new name adds
      ' a fresh entry keyed by that name.
      If mcol.bItemExists(sProperty) = True Then
        oProperty = DirectCast(mcol(sProperty), DynamicObjectProperty)
        oProperty.vntValue = Value
      Else
        oProperty = New DynamicObjectProperty
        oProperty.sName = sProperty
        oProperty.vntValue = Value
        mcol.Add(oProperty, sProperty, -1, -1)
      End If
    End Set
  End Property

  'Get property
  Public ReadOnly Property sProp(sProperty As String, Optional ByVal sDefault As String = "") As String
    Get
      Return sProp(sProperty, sDefault, False)
    End Get
  End Property

  Public ReadOnly Property sProp(sProperty As String, sDefault As String, bCheckType As Boolean) As String
    Get
      Dim vntResult As Object, sResult As String

      vntResult = vntProp(sProperty, sDefault)
      If IsNull(vntResult) = True Then
        sResult = ""
      Else
        sResult = gsCStr(vntResult)
      End If
      ' With bCheckType, both null and empty text fall back to sDefault; without it, only a
      ' missing property does, through vntProp. With default "x", a stored "" gives "", or "x"
      ' with bCheckType.
      If bCheckType = True And sResult = "" Then sResult = sDefault
      Return sResult
    End Get
  End Property

  Public ReadOnly Property oProp(sProperty As String, Optional ByVal oDefault As Object = Nothing) As Object
    Get
      Dim rc As DynamicObjectProperty

      rc = Nothing
      ' Unlike vntProp, this ignores bRaiseError and returns oDefault whenever the name is absent.
      If mcol Is Nothing = False Then rc = DirectCast(mcol(sProperty, False), DynamicObjectProperty)
      If rc Is Nothing = True Then Return oDefault
      Return rc.vntValue
    End Get
  End Property

  'Get property
  Public ReadOnly Property vntProp(sProperty As String, Optional ByVal vntDefault As Object = Nothing) As Object
    Get
      Dim rc As DynamicObjectProperty
      Dim vntResult As Object

      vntResult = Nothing
      rc = Nothing
      If mcol Is Nothing = False Then rc = DirectCast(mcol(sProperty, False), DynamicObjectProperty)
      ' A missing name returns vntDefault. Only when no default object was given does bRaiseError
      ' decide between throwing and returning Nothing.
      If rc Is Nothing = True Then
        If vntDefault Is Nothing = True Then
          If bRaiseError = True Then Throw New System.Exception("Property not set")
          vntResult = Nothing
        Else
          vntResult = vntDefault
        End If
      Else
        vntResult = rc.vntValue
      End If
      Return vntResult
    End Get
  End Property

  Public Function gbClear() As Boolean
    mcol = Nothing
    Return True
  End Function

  Public Function gbNew(sXml As String) As Boolean

    'load object from xml

    Dim oXmlDoc As Xml.XmlDocument, oXmlNode As Xml.XmlNode

    ' Clearing happens first, so an empty string leaves an empty object and reports success.
    gbClear()
    If sXml = "" Then Return True

    oXmlDoc = New Xml.XmlDocument
    Try
      oXmlDoc.LoadXml(sXml)
    Catch ex As Exception
      'probably an xml parse error!
      LogSysEvent("Dynamic Object - Error loading XML: " & ex.ToString, "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
      ' Exit Function leaves the default False as the result, with the object already cleared.
      Exit Function
    End Try

    For Each oXmlNode In oXmlDoc.DocumentElement.ChildNodes
      ' Each child of the root becomes a string property holding its InnerText, so nested markup
      ' is flattened to text and a repeated element name keeps the last value. Children a = 1 and
      ' b = x give a = "1" and b = "x".
      Prop(oXmlNode.Name) = oXmlNode.InnerText
    Next
    Return True
  End Function

  Public Function gbNew(oDyn As DynamicObject) As Boolean

    'load object from another object

    Dim lProperty As Integer, oProperty As DynamicObjectProperty

    ' Passing this same object empties it, because gbClear runs before the loop reads the source.
    gbClear()
    If oDyn Is Nothing = True Then Return True

    For lProperty = 0 To oDyn.lPropertyCount - 1
      oProperty = oDyn.oProperty(lProperty)
      ' Values are assigned, not cloned, so nested objects and other reference values are shared
      ' with the source.
      Prop(oProperty.sName) = oProperty.vntValue
    Next
    Return True
  End Function

  Public Function gbRemoveProperty(sProperty As String) As Boolean
    Dim rc As Boolean

    ' Returns the result of the operation.
    rc = True
    If mcol Is Nothing = True Then Return rc
    ' Errors from Remove, such as a name that is not present, are ignored, and the result is
    ' always True.
    On Error Resume Next

    mcol.Remove(sProperty)

    Return rc
  End Function


  Public Function gsGetJSONString() As String

    ' Convert the dictionary to JSON.
    Dim oList As Object
    oList = goGetGenericDictionary()
    ' Going through the dictionary makes each property a JSON member and each nested DynamicObject
    ' a nested JSON object; a = "1" gives {"a":"1"}.
    Return JsonConvert.SerializeObject(oList)
  End Function

  Public Function goGetGenericDictionary() As Dictionary(Of String, Object)
    Dim oList As Dictionary(Of String, Object)
    Dim lPropertyIndex As Integer

    oList = New Dictionary(Of String, Object)()

    For lPropertyIndex = 0 To lPropertyCount - 1
      Dim oItem As DynamicObjectProperty = oProperty(lPropertyIndex)
      ' Recurses only into values that are themselves DynamicObject. Other values, including
      ' collections that hold DynamicObjects, are stored as they are.
      If TypeOf oItem.vntValue Is DynamicObject Then
        oList.Add(oItem.sName, DirectCast(oItem.vntValue, DynamicObject).goGetGenericDictionary())
      Else
        oList.Add(oItem.sName, oItem.vntValue)
      End If
    Next

    Return oList
  End Function

  'Enumerator implementation programatically exposes collection
  Private Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
    ' Creating an empty collection here lets For Each run over an object that was never filled.
    If mcol Is Nothing = True Then mcol = New Collection()
    Return mcol.GetEnumerator()

  End Function
End Class
