Namespace Global.dorrador.FrontendApp.Webshop.Modulation.wfIWebshopModulation

    ''' <summary>
    ''' B2B login of a shop modulation, made by ASPWebShopItem.oModulationB2BLogin from the
    ''' modulation's Webshop assembly.
    ''' </summary>
    Public Interface IB2BLogin
        Function gbCheckLoginExpected(ByVal oItem As Global.dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopItem) As Boolean
        Function gbCheckLoginOptional(ByVal oItem As Global.dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopItem) As Boolean
        Function gsGetB2BOptionalLogin(ByVal oItem As Global.dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopItem) As String
    End Interface

End Namespace

Namespace Global.dorrador.FrontendApp.Webshop.Addins.wfIWebshopAddins

    ''' <summary>
    ''' A web-shop add-in (tsWebShopAddIn.AddInClass), made by the detail and the payment step
    ''' with CreateObject; it renders its part of the page.
    ''' </summary>
    Public Interface IWebshopAddIn
        Function gsGetContent(ByVal oItem As Global.dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopItem) As String
    End Interface

End Namespace
