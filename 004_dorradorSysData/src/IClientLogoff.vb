''' <summary>
''' Declares one callback that receives the client's info, its ID and whether the logoff happened
''' automatically.
''' </summary>
Public Interface IClientLogoff

    Sub OnLogoff(ByVal oClientInfo As ClientInfo, ByVal sClientID As String, ByVal bAutoLogoff As Boolean)

End Interface
