' Caches values per application in the process-wide MemoryCache.Default, under keys built from the
' client's app name plus database, class, type and key. Every public call first asks
' mbUseGlobalMemoryCache whether caching is on. That flag comes from the "UseGlobalMemoryCache"
' row of tsSettings in the global data source and is itself cached for one minute, while stored
' values expire ten minutes after they are set. When caching is off, reads yield Nothing,
' existence checks yield False, and set and clear report True without touching the cache.
Imports System.Runtime.Caching
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions

Public Class GlobalMemoryCache

    ''' <summary>
    ''' Supplies the app name that prefixes every key, and is passed on when the setting is read
    ''' from the database.
    ''' </summary>
    Private moClientInfo As ClientInfo


    Public Sub New(oClientInfo As ClientInfo)
        moClientInfo = oClientInfo
    End Sub
#Region "Global Value"

    Function goGetValue(ByVal sDatabase As String, ByVal sClass As String, ByVal sType As String, ByVal sKey As String, ByVal oDefault As Object) As Object
        Dim sCacheKey As String
        Dim oCache As MemoryCache
        Dim oValue As Object

        ' When caching is off the result is Nothing, not oDefault.
        If Not mbUseGlobalMemoryCache() Then Return Nothing
        oCache = MemoryCache.Default
        sCacheKey = msGetCacheKey(sDatabase, sClass, sType, sKey)
        ' A lookup that finds nothing, including an entry that has expired, yields Nothing and
        ' falls back to oDefault below.
        oValue = oCache(sCacheKey)
        If oValue Is Nothing Then oValue = oDefault
        Return oValue
    End Function

    Function gsGetValue(ByVal sDatabase As String, ByVal sClass As String, ByVal sType As String, ByVal sKey As String, ByVal sDefault As String) As String
        Return goGetValue(sDatabase, sClass, sType, sKey, sDefault)
    End Function

    Function glGetValue(ByVal sDatabase As String, ByVal sClass As String, ByVal sType As String, ByVal sKey As String, ByVal lDefault As Integer) As Integer
        Return glCInt(goGetValue(sDatabase, sClass, sType, sKey, lDefault))
    End Function

    Public Function gbSetValue(ByVal sDatabase As String, ByVal sClass As String, ByVal sType As String, ByVal sKey As String, ByVal oValue As Object) As Boolean
        Dim sCacheKey As String
        Dim oCache As MemoryCache
        Dim oCacheItemPolicy As CacheItemPolicy

        If Not mbUseGlobalMemoryCache() Then Return True
        oCache = MemoryCache.Default
        sCacheKey = msGetCacheKey(sDatabase, sClass, sType, sKey)
        ' The expiry is absolute: the entry is dropped ten minutes after this call however often
        ' it is read, and a later Set for the same key restarts the ten minutes.
        oCacheItemPolicy = New CacheItemPolicy() With {
            .AbsoluteExpiration = Date.Now.AddMinutes(10)
        }
        oCache.Set(sCacheKey, oValue, oCacheItemPolicy)

        Return True
    End Function

    Public Function gbClearValue(ByVal sDatabase As String, ByVal sClass As String, ByVal sType As String, ByVal sKey As String) As Boolean
        Dim sCacheKey As String
        Dim oCache As MemoryCache

        If Not mbUseGlobalMemoryCache() Then Return True
        oCache = MemoryCache.Default

        sCacheKey = msGetCacheKey(sDatabase, sClass, sType, sKey)
        oCache.Remove(sCacheKey)

        Return True
    End Function

    Public Function gbExistsValue(ByVal sDatabase As String, ByVal sClass As String, ByVal sType As String, ByVal sKey As String) As Boolean
        Dim sCacheKey As String
        Dim oCache As MemoryCache

        If Not mbUseGlobalMemoryCache() Then Return False
        oCache = MemoryCache.Default

        sCacheKey = msGetCacheKey(sDatabase, sClass, sType, sKey)
        Return oCache.Contains(sCacheKey)
    End Function

    Public Function bUseCache() As Boolean
        Return mbUseGlobalMemoryCache()
    End Function

    Private Function msGetCacheKey(ByVal sDatabase As String, ByVal sClass As String, ByVal sType As String, ByVal sKey As String) As String
        ' Parts are joined with "_$_", so app "A", database "D", class "C", type "T" and key "K"
        ' give "A_$_D_$_C_$_T_$_K"; the app name keeps different apps in the same process apart.
        Return moClientInfo.sAppName & "_$_" & sDatabase & "_$_" & sClass & "_$_" & sType & "_$_" & sKey
    End Function

    Private Function mbUseGlobalMemoryCache() As Boolean
        Dim sGlobalMemoryCacheSettingsKey As String
        Dim sUseGlobalMemoryCache As String
        Dim oCache As MemoryCache
        Dim oCacheItemPolicy As CacheItemPolicy

        sGlobalMemoryCacheSettingsKey = moClientInfo.sAppName & "_MF_" & "UseGlobalMemoryCache"
        oCache = MemoryCache.Default

        sUseGlobalMemoryCache = gsCStr(oCache.Get(sGlobalMemoryCacheSettingsKey))

        ' The flag is only ever stored as "True" or "False", so an empty read means it is missing
        ' or has expired, and only then is the table asked again.
        If sUseGlobalMemoryCache.bIsNullOrEmpty Then
            sUseGlobalMemoryCache = DataMethods.gsGetDBValue(moClientInfo, "SettingValue", "tsSettings", "Setting = '" & "UseGlobalMemoryCache" & "'", "", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            If sUseGlobalMemoryCache.bIsNullOrEmpty Then
                sUseGlobalMemoryCache = "False"
            ElseIf gbCBool(sUseGlobalMemoryCache) Then
                sUseGlobalMemoryCache = "True"
            Else
                sUseGlobalMemoryCache = "False"
            End If

            oCacheItemPolicy = New CacheItemPolicy() With {
                .AbsoluteExpiration = Date.Now.AddMinutes(1)
            }
            oCache.Set(sGlobalMemoryCacheSettingsKey, sUseGlobalMemoryCache, oCacheItemPolicy)
            ' The same flag is also written under a key without the app name, which every app in
            ' the process shares.
            oCache.Set("MF_UseGlobalMemoryCache", sUseGlobalMemoryCache, oCacheItemPolicy)
        End If

        Return gbCBool(sUseGlobalMemoryCache)
    End Function

#End Region

End Class
