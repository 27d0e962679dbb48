Imports Xunit

Public Class BuildTests
    <Fact>
    Public Sub StartedBridgeResolvesAnImportedType()
        ' A plain Bridge, with no aliases and no user assemblies, resolves StringBuilder through
        ' its import with exactly one match.
        Dim bridge As New Bridge
        bridge.Context.AddImport("System.Text")
        Dim matches As Integer
        Dim typeimpl = bridge.Context.ResolveNetTypeImpl("StringBuilder", matches)
        Assert.Equal(1, matches)
        Assert.Equal("System.Text.StringBuilder", typeimpl.Name())
    End Sub
End Class
