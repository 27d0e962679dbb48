Imports System.IO
Imports FendaLin.Basic
Imports Host

' The host drives the bridge from one thread; its caches take no locks.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A bridge started as the host starts it: NetFactory with the host stand-in's callback, and a
''' context with the system assemblies.
''' </summary>
Public Class Bridge
    Public ReadOnly Output As New StringWriter
    Public ReadOnly Callback As New HostCallback(Output)
    Public ReadOnly Factory As NetFactory
    Public ReadOnly Context As NetContextImpl

    Public Sub New()
        Factory = New NetFactory(Callback)
        Callback.NetUtil = Factory.NetUtil
        Context = Factory.FactoryImpl.CreateNetContextImpl("Test")
        Context.AddSystemAssemblies(False)
    End Sub

    ''' <summary>A box the host fills through its INetUtil.</summary>
    Public Function Box(ByVal value As Object) As NetBoxImpl
        Dim nb As NETCOMMANDLib.INetBox = Factory.NetUtil.CreateBox()
        nb.SetValue(value)
        Return NetBox.Impl(nb)
    End Function

    ''' <summary>Resolves a script name that must match exactly one type.</summary>
    Public Function Resolve(ByVal name As String) As NetTypeImpl
        Dim matches As Integer
        Dim typeimpl As NetTypeImpl = Context.ResolveNetTypeImpl(name, matches)
        Xunit.Assert.Equal(1, matches)
        Return typeimpl
    End Function
End Class
