Imports System.IO
Imports Xunit

Public Class StartTests
    ''' <summary>
    ''' The host stand-in's run: NetFactory started with its callback, StringBuilder built and
    ''' appended to through the bridge, and the result printed through _Debug, which must reach
    ''' the host's debug output; without an argument the run says so and uses its default.
    ''' </summary>
    <Fact>
    Public Sub HostRunReachesTheHostsDebugOutput()
        Dim saved As TextWriter = Console.Out
        Try
            Dim output As New StringWriter
            Console.SetOut(output)
            Assert.Equal(0, Host.Program.Main({"abc def"}))
            Assert.Equal("abc def" & output.NewLine, output.ToString())

            output = New StringWriter
            Console.SetOut(output)
            Assert.Equal(0, Host.Program.Main({}))
            Assert.Contains("No text given", output.ToString())
            Assert.EndsWith("Hello from the host" & output.NewLine, output.ToString())
        Finally
            Console.SetOut(saved)
        End Try
    End Sub
End Class
