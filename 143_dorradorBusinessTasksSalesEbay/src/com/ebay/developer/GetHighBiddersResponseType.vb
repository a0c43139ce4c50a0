' Extends AbstractResponseType with the list of offers and the listing status for XML
' serialization. The offers sit inside a BidArray wrapper with one Offer element per entry. The
' status enumeration is written only when ListingStatusSpecified is True.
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
    Partial Public Class GetHighBiddersResponseType
        Inherits AbstractResponseType

        Private bidArrayField() As OfferType

        ''' <summary>
        ''' An enumeration field starts at its zero-valued member, so without the flag a default
        ''' status cannot be told apart from one that was actually received. Check
        ''' ListingStatusSpecified before relying on this value.
        ''' </summary>
        Private listingStatusField As ListingStatusCodeType

        ''' <summary>
        ''' The XmlSerializer sets this True when it reads a ListingStatus element, and checks it
        ''' before writing one.
        ''' </summary>
        Private listingStatusFieldSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Offer", IsNullable:=false)> _
        Public Property BidArray() As OfferType()
            Get
                Return Me.bidArrayField
            End Get
            Set(ByVal value() As OfferType)
                Me.bidArrayField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ListingStatus() As ListingStatusCodeType
            Get
                Return Me.listingStatusField
            End Get
            Set(ByVal value As ListingStatusCodeType)
                Me.listingStatusField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ListingStatusSpecified() As Boolean
            Get
                Return Me.listingStatusFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.listingStatusFieldSpecified = value
            End Set
        End Property
    End Class

End Namespace
