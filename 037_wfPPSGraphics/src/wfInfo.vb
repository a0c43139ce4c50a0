' Holds the client ID, web root, dialog type and parameters that GetData uses to build request
' URLs. sURLProcess maps the dialog type to a server page path, and oParams is created on first
' read, so the getter never returns Nothing.
Imports System.Windows
Imports System.Windows.Controls

Public Class wfInfo
    Public sClientID As String
    Public sWebPageRoot As String
    Public sDialogType As String
    Public sErrMessage As String
    Public moParams As DynamicObject

    Public Property oParams() As DynamicObject
        Get
            If moParams Is Nothing Then
                moParams = New DynamicObject
            End If
            Return moParams
        End Get
        Set(ByVal value As DynamicObject)
            moParams = value
        End Set
    End Property

    Public Function gbSetParams(ByVal sParams As String) As Boolean
        Try
            ' A new object replaces the old one, so no earlier parameter survives; if gbInit
            ' throws, its message is appended to sErrMessage and False is returned, leaving the
            ' new object as gbInit left it.
            oParams = New DynamicObject
            Call DynamicObjectTools.gbInit(oParams, sParams)
            Return True
        Catch ex As Exception
            sErrMessage &= Chr(13) & Chr(10) & ex.Message
            Return False
        End Try
    End Function

    Public ReadOnly Property sURLProcess() As String
        Get
            ' Exact, case-sensitive match; e.g. "PPSGraphicResource" gives the resource page,
            ' while any other value, including Nothing, gives the default page.
            Select Case sDialogType
                Case "PPSGraphicPPSOrder"
                    Return "/ie50/PPS/PPSGraphics/PPSGraphicPPSOrder/PPSGraphicPPSOrderSLGetData.aspx"
                Case "PPSGraphicPPSOrders"
                    Return "/ie50/PPS/PPSGraphics/PPSGraphicPPSOrders/PPSGraphicPPSOrdersSLGetData.aspx"
                Case "PPSGraphicResource"
                    Return "/ie50/PPS/PPSGraphics/PPSGraphicResource/PPSGraphicResourceSLGetData.aspx"
                Case "PPSGraphicResources"
                    Return "/ie50/PPS/PPSGraphics/PPSGraphicResources/PPSGraphicResourcesSLGetData.aspx"
                Case Else
                    Return "/ie50/PPS/PPSGraphics/PPSGraphicSLDefault.aspx"
            End Select
        End Get
    End Property

End Class
