' Holds one key and value pair, both starting as empty strings.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data

Public Class ASPWebShopFormParam
  Public sKey As String = ""
  Public sValue As String = ""
End Class
