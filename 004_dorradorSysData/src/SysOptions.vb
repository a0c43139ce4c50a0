''' <summary>
''' Reads application settings from the registry and derives values from them. sOption is the single
''' lookup: it reads a named value under "Options", or "Options/&lt;app&gt;" when an app name is
''' given. The other properties build on it.
''' </summary>
Public Class SysOptions


''' <summary>
''' The result is empty when the registry call leaves sValue unset.
''' </summary>
Public Shared ReadOnly Property sOption(byval sName as String, byval sAppName as string) as string
    Get

        Dim sValue as String = ""
        Dim sPath as string = "Options"
        If sAppName <> "" Then sPath = sPath & "/" & sAppName
        Sys.Tools.RegistryFunctions.gbGetRegistryValueString(sPath, sName, sValue, True, "")
        sOption = sValue

    End Get

End Property


Public Shared ReadOnly Property sWebRootName(byval bSSL as Boolean, byval sAppName as string) as String
    Get
        Dim sName as string

        sName = sOption("WebRootName", sAppName)
        Dim sSSL as String
        sSSL = sOption("WebRootNameSSL", sAppName)

        If Sys.Tools.StringFunctions.UCase(Sys.Tools.StringFunctions.Left(sName, 7)) = "HTTP://" Then sName = Sys.Tools.StringFunctions.Mid(sName, 8)
        If Sys.Tools.StringFunctions.UCase(Sys.Tools.StringFunctions.Left(sName, 8)) = "HTTPS://" Then sName = Sys.Tools.StringFunctions.Mid(sName, 9)
        If bSSL Then
            If sSSL = "" Then
                sName = "https://" & sName
            Else
                sName = sSSL
            End If
        Else
            sName = "http://" & sName
        End If
        sWebRootName = sName
    End Get
End Property

Public Shared ReadOnly Property sVersion() As String
    Get
        sVersion = "30"
    End Get
End Property


''' <summary>
''' True only for "true" in any letter case or for "-1"; anything else, including an empty option,
''' gives False.
''' </summary>
Public Shared ReadOnly Property bInhouse(byval sAppName as string) As Boolean
    Get
        Dim sValue As String
        sValue = sOption("Inhouse", sAppName)
        If Sys.Tools.StringFunctions.LCase(sValue) = "true" Or sValue = "-1" Then bInhouse = True
    End Get
End Property

''' <summary>
''' Uses the same rule as bInhouse, applied to the SaaS option.
''' </summary>
Public Shared ReadOnly Property bSaaS(byval sAppName as string) As Boolean
    Get
        Dim sValue As String
        sValue = sOption("SaaS", sAppName)
        If Sys.Tools.StringFunctions.LCase(sValue) = "true" Or sValue = "-1" Then bSaaS = True
    End Get
End Property


End Class
