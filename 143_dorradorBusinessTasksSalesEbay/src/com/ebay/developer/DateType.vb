' Represents a calendar date as three separate integers (year, month and day) for XML
' serialization, each with its own presence flag, plus a catch-all for unmapped elements. Nothing
' here checks the parts against each other, so a day of 31 with a month of 2 is stored as given.
' Each part is written only when its Specified flag is True. A part that is absent on reading
' stays 0 with its flag False.
Option Strict Off
Option Explicit On

Imports System.Diagnostics
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports System
Imports System.Xml.Serialization

Namespace dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3074"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ebay:apis:eBLBaseComponents")>  _
    Partial Public Class DateType

        Private yearField As Integer

        ''' <summary>
        ''' The XmlSerializer reads this flag through YearSpecified to decide whether to emit Year.
        ''' XmlIgnore on that property keeps the flag itself out of the XML. A Year of 0 cannot be
        ''' told apart from a missing year unless this flag is checked.
        ''' </summary>
        Private yearFieldSpecified As Boolean

        Private monthField As Integer

        Private monthFieldSpecified As Boolean

        Private dayField As Integer

        Private dayFieldSpecified As Boolean

        ''' <summary>
        ''' Collects child elements that match no member on reading and writes them back unchanged
        ''' on output.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        Public Property Year() As Integer
            Get
                Return Me.yearField
            End Get
            Set(ByVal value As Integer)
                Me.yearField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property YearSpecified() As Boolean
            Get
                Return Me.yearFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.yearFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Month() As Integer
            Get
                ' No range check is made: any Integer, including 0 or 13, is kept and serialized
                ' as is once MonthSpecified is True.
                Return Me.monthField
            End Get
            Set(ByVal value As Integer)
                Me.monthField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MonthSpecified() As Boolean
            Get
                Return Me.monthFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.monthFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property Day() As Integer
            Get
                Return Me.dayField
            End Get
            Set(ByVal value As Integer)
                Me.dayField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property DaySpecified() As Boolean
            Get
                Return Me.dayFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.dayFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()> _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set(ByVal value() As System.Xml.XmlElement)
                Me.anyField = value
            End Set
        End Property
    End Class

End Namespace
