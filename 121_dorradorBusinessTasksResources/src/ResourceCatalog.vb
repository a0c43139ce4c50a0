' Loads one resource catalog row and the resources linked to it, then answers day-level questions
' by adding up the free amount of every loaded resource for a calendar day. bInit must run first,
' because it sets the catalog ID, the member properties and the resource collection that the other
' methods read. Allocations are written to and deleted from tdResourceCatalogAllocations, and new
' ones are written only for comprehensive-survey catalogs. The start-date search moves forward one
' day at a time until the summed free amount covers the requested amount.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions

''' <summary>
''' ResourceCatalog-Datenklasse
''' </summary>
Public Class ResourceCatalog

    ''' <summary>
    ''' Wird in der Resource als Fremdschlüssel geführt
    ''' </summary>
    Private mlResourceCatalogID As Integer

    ''' <summary>
    ''' Member-Objekt zum Aufnehmen der Properties aus der DB
    ''' </summary>
    Private moMember As New Sys.Tools.DynamicObject

    ''' <summary>
    ''' Flag ob es sich um eine umfsssende Umfrage handelt
    ''' </summary>
    Public ReadOnly Property bIsComprehensiveSurvey() As Boolean
        Get
            ' A missing property counts as False, so such catalogs take no allocations in
            ' glAddAllocationEntry.
            Return moMember.bProp("IsComprehensiveSurvey", False)
        End Get
    End Property

#Region " Member- bzw. Kind-Collections "
    ''' <summary>
    ''' In der Collection sind die Resources als Instanzen hinterlegt.
    ''' </summary>
    Private mcolRessources As New Sys.Tools.Collection

    ''' <summary>
    ''' Collection with all Resources of the Catalog
    ''' </summary>
    Public ReadOnly Property Resources As Sys.Tools.Collection
        Get
            Return mcolRessources
        End Get
    End Property

#End Region

    Public Function bInit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lResourceCatalogID As Integer) As Boolean
        ' The ID is stored before the lookup, so it is set even when bInit then returns False.
        mlResourceCatalogID = lResourceCatalogID

        Dim oRs As Sys.Data.Recordset
        Dim oFRs As Sys.Data.FastRecordset
        Dim oResource As Resource

        oRs = grsGetDBRecordset(oClientInfo,
                                "*",
                                "tdResourceCatalogs",
                                "ResourceCatalogID=" & lResourceCatalogID)
        ' With no catalog row, bInit returns False and leaves the member object and the resource
        ' collection unfilled.
        If oRs.EOF Then Return False
        gbInit(moMember, oRs)

        oFRs = gfrsGetFastRecordset(oClientInfo,
                                    "ResourceID",
                                    "tdResourceCatalogResources",
                                    "ResourceCatalogID=" & lResourceCatalogID)

        ' Each link row gives one Resource, built by its own bInit with the ResourceID from the
        ' first column.
        Do While Not oFRs.EOF
            oResource = New Resource
            oResource.bInit(oClientInfo, oFRs(0).lValue)
            ' Resources are appended and the collection is not cleared first, so a second bInit
            ' call adds the same resources again.
            mcolRessources.Add(oResource)
            oFRs.MoveNext()
        Loop
        Return True
    End Function

    Public Function bAvaiableAtDateTime(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal dtDateTime As Date, ByVal lTimeAmount As Integer) As Boolean
        Dim cTimeStillAvaiable As Decimal = 0
        ' Only the calendar day of dtDateTime is used, because cGetAvaiableTimeAtDate drops the
        ' time part.
        cTimeStillAvaiable = cGetAvaiableTimeAtDate(oClientInfo, dtDateTime)

        ' The day counts as available when the free total covers the requested amount.
        If cTimeStillAvaiable >= lTimeAmount Then
            ' Example: resources with 2, 0 and 4 free give 6, so an amount of 6 returns True and 7
            ' returns False.
            Return True
        Else
            Return False
        End If
    End Function

    Public Function cGetAvaiableTimeAtDate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal dtDateTime As Date) As Decimal
        Dim cTotalAvaiable As Decimal = 0
        Dim cToAdd As Decimal = 0
        ' With no resources the total stays 0, so any positive amount is unavailable and an amount
        ' of 0 is available.
        For Each oRessource As Resource In mcolRessources
            ' The interval runs from midnight of the day to midnight of the next day, and the
            ' remaining arguments go to Resource unchanged.
            cToAdd = oRessource.dGetAvailableAmountInIntervall(dtDateTime.Date, dtDateTime.Date.AddDays(1), "100", True, True)
            cTotalAvaiable += cToAdd

        Next
        Return cTotalAvaiable
    End Function


#Region "Demand-Methods"
    ''' <summary>
    ''' adds an Entry to the AllocationTable of ClientInfo
    ''' </summary>
    ''' <param name="sAllocationDesc">Allocation Reference</param>
    ''' <param name="lEntityID">For Reference to Entity</param>
    ''' <param name="lRecordID">for Reference to A record in the Entity</param>
    Public Function glAddAllocationEntry(ByVal oClientInfo As Sys.Data.ClientInfo,
                                         ByVal dtDateTimeFrom As Date,
                                         ByVal dtDateTimeTo As Date,
                                         Optional ByVal sAllocationDesc As String = "",
                                         Optional ByVal lEntityID As Integer = 0,
                                         Optional ByVal lRecordID As Integer = 0) As Integer
        ' A duration of 0 makes the other overload work out the length from the two dates.
        Return glAddAllocationEntry(oClientInfo, dtDateTimeFrom, dtDateTimeTo, sAllocationDesc, lEntityID, lRecordID, 0)
    End Function

    Public Function glAddAllocationEntry(ByVal oClientInfo As Sys.Data.ClientInfo,
                                         ByVal dtDateTimeFrom As Date,
                                         ByVal dtDateTimeTo As Date,
                                         ByVal sAllocationDesc As String,
                                         ByVal lEntityID As Integer,
                                         ByVal lRecordID As Integer,
                                         ByVal lAllocDuration As Integer) As Integer

        Dim lAllocationID As Integer = 0
        Dim lDuration As Integer = 0
        Dim sSql As String
        Dim oTimeSpan As TimeSpan

        ' Catalogs that are not comprehensive surveys write nothing and return 0 instead of an
        ' allocation ID.
        If moMember.bProp("IsComprehensiveSurvey", False) = False Then Return 0

        If lAllocDuration = 0 Then
            oTimeSpan = dtDateTimeTo - dtDateTimeFrom
            ' The length is stored in seconds, so 09:00 to 10:30 gives 5400.
            lDuration = glCInt(oTimeSpan.TotalSeconds)
        Else
            lDuration = lAllocDuration
        End If

        ' The new ID is taken before the insert is built, and this same ID is returned to the
        ' caller.
        lAllocationID = RecordID.glGetNextRecordID(oClientInfo, "tdResourceCatalogAllocations")
        sSql = "INSERT INTO tdResourceCatalogAllocations(AllocationID,ResourceCatalogID,AllocFrom,AllocTo,AllocDate,AllocAmount,AllocDesc,EntityID,RecordID)VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"

        sSql = Replace(sSql, "$1$", lAllocationID)
        sSql = Replace(sSql, "$2$", mlResourceCatalogID)
        sSql = Replace(sSql, "$3$", gsDateTime2Sql(dtDateTimeFrom))
        sSql = Replace(sSql, "$4$", gsDateTime2Sql(dtDateTimeTo))
        ' AllocDate keeps only the date of the start, while AllocFrom and AllocTo keep the full
        ' date and time.
        sSql = Replace(sSql, "$5$", gsDate2Sql(dtDateTimeFrom))
        sSql = Replace(sSql, "$6$", lDuration)
        sSql = Replace(sSql, "$7$", gsStr2Sql(sAllocationDesc))
        sSql = Replace(sSql, "$8$", lEntityID)
        sSql = Replace(sSql, "$9$", lRecordID)

        glDBExecute(oClientInfo, sSql)

        Return lAllocationID
    End Function

    Public Function gbDeleteAllocationEntry(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lAllocationID As Integer) As Boolean
        ' The row is matched by AllocationID alone, not by catalog, and True is returned whatever
        ' the delete did.
        glDBDelete(oClientInfo, "tdResourceCatalogAllocations", "AllocationID=" & lAllocationID)
        Return True
    End Function

#End Region
#Region "StartDate-Checking"
    Public Function gdtGetNextStartDate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal dtStartDate As DateTime, ByVal lAmount As Integer) As DateTime
        Return gdtGetNextStartDate(oClientInfo, dtStartDate, lAmount, True)
    End Function

    Public Function gdtGetNextStartDate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal dtStartDate As DateTime, ByVal lAmount As Integer, ByVal bWithAmountCheck As Boolean) As DateTime
        ' The recursion counter starts at 0 here.
        Return mdtGetNextStartDate(oClientInfo, dtStartDate, lAmount, bWithAmountCheck, 0)
    End Function

    Private Function mdtGetNextStartDate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal dtStartDate As DateTime, ByVal lAmount As Integer, ByVal bWithAmountCheck As Boolean, ByVal lRecursiveCount As Integer) As DateTime
        lRecursiveCount += 1
        ' The first call has count 1 and checks the start date, so the dates from start to start
        ' plus 198 days are checked before the 200th call throws.
        If lRecursiveCount >= 200 Then
            Throw New Exception(gsTranslate(oClientInfo, "Stacküberlauf bei Zeitplanung"))
        End If
        If bAvaiableAtDateTime(oClientInfo, dtStartDate, lAmount) Then
            ' The date comes back with the time of day it was given, which later calls keep
            ' because AddDays keeps the time.
            Return dtStartDate
        Else
            ' Each step checks the next day at the same time of day, with the amount and flag
            ' unchanged.
            Return mdtGetNextStartDate(oClientInfo, dtStartDate.AddDays(1), lAmount, bWithAmountCheck, lRecursiveCount)
        End If
    End Function


#End Region

End Class
