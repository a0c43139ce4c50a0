Imports Xunit
Imports dorrador.Sys.Tools

Public Class SysToolsTests
    <Fact>
    Public Sub CollectionFindsItemsByKeyIgnoringCase()
        Dim col As New Collection()
        col.Add("one", "Key1")
        Assert.Equal("one", col("KEY1"))
    End Sub
End Class
