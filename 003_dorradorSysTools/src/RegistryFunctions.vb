' Reads and writes Integer and String registry values, and grants key permissions, under the
' current-user or local-machine hive. Every method builds the same path: sKey, defaulting to
' gsGetRegistryDefaultKey, concatenated directly with sSubKey. bLocalMachine then picks the hive.
' The value setters open the key for writing and create it if it is missing. The readers open it
' read-only and report a missing key or value through False, or through an empty or zero result.
Imports System.Security.AccessControl

Public Class RegistryFunctions

  Public Shared Function gsGetRegistryDefaultKey() As String
    ' The path is relative to the chosen hive and ends in a backslash, so a subkey can be appended
    ' directly.
    Return "Software\dorrador\3.0\"
  End Function

  Public Shared Function gbSetRegistryValueLong(sSubKey As String, sName As String, lValue As Integer, Optional ByVal bLocalMachine As Boolean = False, Optional ByVal sKey As String = "") As Boolean
    Dim oKey As Microsoft.Win32.RegistryKey, oSubKey As Microsoft.Win32.RegistryKey

    sSubKey = Replace(sSubKey, "/", "\", True)
    If sKey = "" Then sKey = gsGetRegistryDefaultKey()
    ' No separator is added, so a sKey supplied by the caller needs its own trailing backslash.
    ' With the default root, sSubKey "Settings" gives Software\dorrador\3.0\Settings.
    sKey = sKey & sSubKey
    If bLocalMachine = True Then
      oKey = Microsoft.Win32.Registry.LocalMachine
    Else
      oKey = Microsoft.Win32.Registry.CurrentUser
    End If

    oSubKey = oKey.OpenSubKey(sKey, True)
    ' CreateSubKey builds the whole path, including any missing parent keys.
    If oSubKey Is Nothing Then oSubKey = oKey.CreateSubKey(sKey)
    If oSubKey Is Nothing Then Return False

    ' An Integer is stored as a REG_DWORD value, overwriting any existing value of that name.
    oSubKey.SetValue(sName, lValue)
    oSubKey.Close()
    Return True
  End Function

  Public Shared Function gbGetRegistryValueLong(sSubKey As String, sName As String, ByRef lValue As Integer, Optional ByVal bLocalMachine As Boolean = False, Optional ByVal sKey As String = "") As Boolean
    Dim oKey As Microsoft.Win32.RegistryKey, oSubKey As Microsoft.Win32.RegistryKey, oValue As Object

    ' Reset first, so a False result always leaves 0 in lValue.
    lValue = 0

    sSubKey = Replace(sSubKey, "/", "\", True)
    If sKey = "" Then sKey = gsGetRegistryDefaultKey()
    sKey = sKey & sSubKey
    If bLocalMachine = True Then
      oKey = Microsoft.Win32.Registry.LocalMachine
    Else
      oKey = Microsoft.Win32.Registry.CurrentUser
    End If

    oSubKey = oKey.OpenSubKey(sKey, False)

    If oSubKey Is Nothing Then Return False

    oValue = oSubKey.GetValue(sName)
    oSubKey.Close()
    If oValue Is Nothing = True Then Return False

    ' CInt accepts the stored DWORD and also numeric text; non-numeric text throws.
    lValue = CInt(oValue)
    Return True
  End Function

  Public Shared Function gbSetRegistryValueString(sSubKey As String, sName As String, sValue As String, Optional ByVal bLocalMachine As Boolean = False, Optional ByVal sKey As String = "") As Boolean
    Dim oKey As Microsoft.Win32.RegistryKey, oSubKey As Microsoft.Win32.RegistryKey

    sSubKey = Replace(sSubKey, "/", "\", True)
    If sKey = "" Then sKey = gsGetRegistryDefaultKey()
    sKey = sKey & sSubKey

    If bLocalMachine = True Then
      oKey = Microsoft.Win32.Registry.LocalMachine
    Else
      oKey = Microsoft.Win32.Registry.CurrentUser
    End If

    oSubKey = oKey.OpenSubKey(sKey, True)
    If oSubKey Is Nothing Then oSubKey = oKey.CreateSubKey(sKey)
    If oSubKey Is Nothing Then Return False

    ' A String is stored as a REG_SZ value.
    oSubKey.SetValue(sName, sValue)
    oSubKey.Close()
    Return True

  End Function

  Public Shared Function gbGetRegistryValueString(sSubKey As String, sName As String, ByRef sValue As String, Optional ByVal bLocalMachine As Boolean = False, Optional ByVal sKey As String = "") As Boolean

    Dim oKey As Microsoft.Win32.RegistryKey, oSubKey As Microsoft.Win32.RegistryKey, oValue As Object

    ' Cleared first, so callers see an empty string whenever False is returned.
    sValue = ""

    sSubKey = Replace(sSubKey, "/", "\", True)
    If sKey = "" Then sKey = gsGetRegistryDefaultKey()
    sKey = sKey & sSubKey

    If bLocalMachine = True Then
      oKey = Microsoft.Win32.Registry.LocalMachine
    Else
      oKey = Microsoft.Win32.Registry.CurrentUser
    End If

    oSubKey = oKey.OpenSubKey(sKey, False)

    If oSubKey Is Nothing Then Return False

    oValue = oSubKey.GetValue(sName)
    oSubKey.Close()
    If oValue Is Nothing = True Then Return False


    sValue = CStr(oValue)
    Return True

  End Function

  ' Returns a registry value as a string or as a number

  Public Shared Function gvntGetRegistryValue(sSubKey As String, sName As String, Optional ByVal bLocalMachine As Boolean = False, Optional ByVal sKey As String = "", Optional ByVal bString As Boolean = False) As Object

    Dim oKey As Microsoft.Win32.RegistryKey, oSubKey As Microsoft.Win32.RegistryKey
    Dim oValue As Object

    sSubKey = Replace(sSubKey, "/", "\", True)
    If sKey = "" Then sKey = gsGetRegistryDefaultKey()
    sKey = sKey & sSubKey

    If bLocalMachine = True Then
      oKey = Microsoft.Win32.Registry.LocalMachine
    Else
      oKey = Microsoft.Win32.Registry.CurrentUser
    End If

    oSubKey = oKey.OpenSubKey(sKey, False)
    ' A missing key returns "" or 0 according to bString, matching the result type the caller
    ' asked for.
    If oSubKey Is Nothing Then
      If bString = True Then
        Return ""
      Else
        Return 0
      End If
    End If
    oValue = oSubKey.GetValue(sName)
    oSubKey.Close()

    ' A missing value inside an existing key is passed on to the conversions rather than handled
    ' here.
    If bString = True Then
      Return CStr(oValue)
    Else
      Return glCInt(oValue)
    End If

  End Function

  ' Set permission on a registry key.

  Public Shared Function gbSetRegistryPermission(sSubKey As String, Optional ByVal bLocalMachine As Boolean = False, Optional ByVal sKey As String = "", Optional sUser As String = "") As Boolean

    Dim oKey As Microsoft.Win32.RegistryKey, oSubKey As Microsoft.Win32.RegistryKey, oAccessRule As RegistryAccessRule
    Dim oRuleSecurity As System.Security.AccessControl.RegistrySecurity

    sSubKey = Replace(sSubKey, "/", "\", True)
    If sKey = "" Then sKey = gsGetRegistryDefaultKey()
    sKey = sKey & sSubKey

    If bLocalMachine = True Then
      oKey = Microsoft.Win32.Registry.LocalMachine
    Else
      oKey = Microsoft.Win32.Registry.CurrentUser
    End If

    oSubKey = oKey.OpenSubKey(sKey, True)
    ' Unlike the value setters, this does not create the key; the key must already exist.
    If oSubKey Is Nothing Then Return False

    Try
      ' Adds an Allow FullControl rule for sUser to the key's existing access list rather than
      ' replacing the list. No inheritance flags are given, so the rule covers this key only.
      oAccessRule = New RegistryAccessRule(sUser, RegistryRights.FullControl, AccessControlType.Allow)

      oRuleSecurity = oSubKey.GetAccessControl()
      oRuleSecurity.AddAccessRule(oAccessRule)
      oSubKey.SetAccessControl(oRuleSecurity)
    Finally
      ' The key is closed even when building or applying the rule throws. Such exceptions still
      ' reach the caller, so True means the rule was applied.
      oSubKey.Close()
    End Try
    Return True

  End Function

End Class
