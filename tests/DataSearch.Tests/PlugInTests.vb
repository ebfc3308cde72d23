''' <summary>
''' Loading the plug-in registers four search providers, each stored under a key equal to its own
''' Name.
''' </summary>
Public Class PlugInTests
    <Fact>
    Public Sub LoadingThePlugInRegistersTheFourProviders()
        Dim manager = Host.Start()
        Assert.Equal({"DocSearchProvider", "FullSearchProvider", "RaumdatenProvider", "TestSearchProvider"}, manager.SearchProviders.Keys.OrderBy(Function(k) k))
        Assert.All(manager.SearchProviders, Sub(p) Assert.Equal(p.Key, p.Value.Name))
    End Sub
End Class
