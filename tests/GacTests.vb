Imports Xunit

Public Class GacTests
    ''' <summary>
    ''' The host lists the global assembly cache to offer references: one "#display name" a line,
    ''' System among them, and an entry of the list loads by its display name.
    ''' </summary>
    <Fact>
    Public Sub GacListsDisplayNamesThatLoad()
        Dim bridge As New Bridge
        Dim lines As String() = bridge.Context.GAC().Split({vbCrLf}, StringSplitOptions.None)
        Const system As String = "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        Assert.Contains("#" & system, lines)
        Assert.Equal("", lines.Last())
        For Each line As String In lines.Take(lines.Length - 1)
            Assert.Matches("^#[^,]+, Version=[0-9.]+, Culture=[^,]+, PublicKeyToken=([0-9a-f]{16}|null)$", line)
        Next
        Dim picked As String = lines.First(Function(line) line.StartsWith("#System.Xml,")).Substring(1)
        Assert.Equal(picked, bridge.Factory.FactoryImpl.LoadAssembly(picked).GetValueRaw().FullName)
    End Sub
End Class
