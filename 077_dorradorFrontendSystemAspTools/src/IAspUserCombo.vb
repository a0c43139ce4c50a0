#Region "Imports"

Imports dorrador.Sys.Data

#End Region

Public Interface IAspUserCombo
   ''' <summary>
   ''' Returns a Boolean and fills the caller's description and value strings ByRef.
   ''' </summary>
   Function gbGetUserCombo(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sDescriptions As String, ByRef sValues As String) As Boolean
End Interface
