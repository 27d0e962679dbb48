Imports System.IO
Imports FendaLin.Basic
Imports Host
Imports Xunit

''' <summary>
''' Compiled VB.NET macros as the host drives them: NetFactory.Compile, then the factory's
''' LoadAssemblyCompiledDll, the box's CallMain and UnloadAssemblyCompiledDll. Main (Module1.vb)
''' writes Greeting() (Module2.vb) and the command to the injected member Output.
''' </summary>
Public Class MacroTests

    ' An Imports line (one injected line) and the injected member Output.
    Private Const References As String = "Imports System.Text" & vbCrLf & "ext|Output|System.IO.TextWriter" & vbCrLf

    Shared Sub New()
        ' Mono's VB CodeDom provider runs vbnc from PATH: the stand-in in stubs/.
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        Environment.SetEnvironmentVariable("PATH", stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Private Shared Function Lines(ByVal ParamArray text() As String) As String
        Return String.Join(vbCrLf, text) & vbCrLf
    End Function

    ''' <summary>
    ''' Compiles the project (a new DLL name each time) with Module2's Greeting body, loads it and
    ''' calls Main with "now"; returns Compile's answer, else CallMain's. Deletes the DLL made.
    ''' </summary>
    Private Shared Function Run(ByVal bridge As Bridge, ByVal references As String, ByVal greeting As String) As String
        Dim dllname As New HostDllName With {
            .DllNameValue = "Macro-" & Guid.NewGuid().ToString("N"), .LibNameValue = "Macro",
            .ReferencesValue = references, .ProjectPathValue = "/macros/Macro.wwb", .CompileIdValue = "1",
            .EntryPointValue = "Main", .CodeIdValue = New Object}
        bridge.Callback.RegisterExtension("Output", bridge.Output)
        Dim dll As String = _DynamicDllManager.GetDllPath(dllname)
        Try
            Dim errstr As String = bridge.Factory.Compile(dllname, {
                Lines("Module Module1", "    Sub Main()", "        Output.Write(Greeting() & "" "" & Command())", "    End Sub", "End Module"),
                Lines("Module Module2", "    Function Greeting() As String", "        " & greeting, "    End Function", "End Module")},
                {"Module1.vb", "Module2.vb"})
            If errstr IsNot Nothing Then Return errstr
            Dim box As NetBoxImpl = bridge.Factory.FactoryImpl.LoadAssemblyCompiledDll(dllname)
            Dim mine = Function() CBool(_DynamicDllManager.CallDll(dllname, CType(box.GetValueRaw(), Reflection.Assembly), "__zIsMyCodeUnit", {dllname.CodeIdValue}))
            Assert.True(mine())
            Dim result As String = box.CallMain(dllname, "now")
            bridge.Factory.FactoryImpl.UnloadAssemblyCompiledDll(dllname)
            Assert.False(mine())
            Return result
        Finally
            File.Delete(dll)
        End Try
    End Function

    <Fact>
    Public Sub CompiledMacroRunsMainWithItsReferencesInjectedMemberAndCommand()
        Dim bridge As New Bridge
        Dim numerics As String = "Imports System.Numerics" & vbCrLf & "System.Numerics.dll|" & vbCrLf & References
        Assert.Null(Run(bridge, numerics, "Return New StringBuilder(""Hello "").Append(BigInteger.Pow(2, 70)).ToString()"))
        Assert.Equal("Hello 1180591620717411303424 now", bridge.Output.ToString())
    End Sub

    <Fact>
    Public Sub CompileTakesAndReleasesTheLockOfAHolderThatEnded()
        Const name As String = "FendaLin.Basic.DynamicDllManager.Lock"
        Dim holder As New Threading.Thread(Sub() Call New Threading.Mutex(False, name).WaitOne())
        holder.Start()
        holder.Join()
        Assert.Null(Run(New Bridge, References, "Return ""Hi"""))
        Dim free As Boolean
        Dim other As New Threading.Thread(Sub() free = New Threading.Mutex(False, name).WaitOne(0))
        other.Start()
        other.Join()
        Assert.True(free)
    End Sub

    <Fact>
    Public Sub CompileErrorNamesTheFileAndLineLessTheInjectedLines()
        Dim errstr As String = Run(New Bridge, References, "Return Undeclared")
        Assert.StartsWith(":VB.NET:/macros/Macro.wwb>Module2.vb#3, Col=16, Num=BC30451, Msg='Undeclared' is not declared.", errstr)
    End Sub

    <Fact>
    Public Sub ExceptionInMainComesBackFromCallMainAsItsMessage()
        Assert.Equal("(-2146233079) Broken", Run(New Bridge, References, "Throw New InvalidOperationException(""Broken"")"))
    End Sub

End Class
