'
' Webshop-Modul - Default Settings
'

Public Class ASPWebshopDefaultSettings

End Class
