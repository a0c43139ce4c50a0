''' <summary>
''' Datenstruktur, die die summierten Werte für einzelnen Positionen aufnimmt
''' </summary>
Public Class GroupedPos
    ''' <summary>
    ''' Das Erlöskonto der Summe
    ''' </summary>
    Public sAccount As String
    ''' <summary>
    ''' Die Summe der Nettowerte
    ''' </summary>
    Public cNetSum As Decimal
    ''' <summary>
    ''' Die SUmme der Steuer
    ''' </summary>
    Public cTaxSum As Decimal
    ''' <summary>
    ''' Die Nummer der Kostenstelle
    ''' </summary>
    Public sCostCenter As String
    ''' <summary>
    ''' Die Nummer des Kostenobjekts
    ''' </summary>
    Public sCostObjective As String
End Class
