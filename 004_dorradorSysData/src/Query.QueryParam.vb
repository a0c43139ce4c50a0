' Holds one named SQL parameter for QueryParams: its name, SQL type, length and value.
Imports System.Data.SqlClient
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions

Public Class QueryParam
    Public sName As String
    Public lDBType As SqlDbType
    Public lLen As Integer
    Public oValue As Object
End Class
