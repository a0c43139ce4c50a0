' Holds a database command together with its connection, client context and data source.
Option Explicit On

Imports dorrador.Sys.Tools

Public Class clsStoredProc

    Public cmd As System.Data.IDbCommand
    Public oClientInfo As ClientInfo
    Public cnn As System.Data.IDbConnection
    Public nDataSource As PublicEnums.wfEnumDataSources
End Class
