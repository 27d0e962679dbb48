Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports FendaLin.Basic
Imports Xunit

''' <summary>A delegate with a ByRef parameter and a return type of its own.</summary>
Public Delegate Function Accumulate(ByRef total As Integer, ByVal value As Integer) As Long

Public Class DelegateTests
    Private Const ScriptDelegateVT As Integer = &H5F00001

    ''' <summary>A script procedure as the script hands it on: the host's procedure object, boxed.</summary>
    Private Shared Function ProcedureBox(ByVal b As Bridge, ByVal procedure As Func(Of Object(), Object)) As NetBoxImpl
        Return b.Factory.FactoryImpl.CreateBoxImpl(Marshal.GetObjectForIUnknown(b.Callback.RegisterProcedure(procedure)))
    End Function

    ''' <summary>
    ''' The host sorts a list with its own comparison: Sort validated for a script procedure
    ''' (_Delegate), the procedure cast to the parameter's delegate type (NetFactoryImpl.Cast ->
    ''' host CreateNetDelegate -> _DelegateWrapper), Sort invoked; the procedure's Long results
    ''' come back as the Comparison's Integer.
    ''' </summary>
    <Fact>
    Public Sub ScriptComparisonSortsAList()
        Dim b As New Bridge
        Dim objecttype As NetTypeImpl = b.Factory.FactoryImpl.CreateAliasNetType("System.Object", "Object", &HBB00000)
        Dim list As New List(Of Integer) From {3, 1, 2}
        Dim listbox As NetBoxImpl = b.Factory.FactoryImpl.CreateBoxImpl(list)
        Dim latebound As Boolean
        Dim sort As NetMemberImpl = listbox.GetNetTypeImpl().Validate(b.Context, "Sort", 0, {objecttype}, {ScriptDelegateVT}, Nothing, latebound)
        Dim comparison As NetBoxImpl = sort.ParameterNetType(0).BoxCast(ProcedureBox(b, Function(a) CLng(CInt(a(1)).CompareTo(a(0)))), 0)
        Dim byrefs As Integer, nullable As Boolean, ex As NetBoxImpl = Nothing
        sort.InvokeMember(listbox, 0, {comparison}, byrefs, nullable, ex)
        Assert.Null(ex)
        Assert.Equal({3, 2, 1}, list)
    End Sub

    ''' <summary>
    ''' A late-bound call hands the procedure object itself to a delegate parameter: the binder
    ''' turns it into the delegate. ValidateDelegate checks a procedure's types against a delegate.
    ''' </summary>
    <Fact>
    Public Sub LateBoundCallAndValidateDelegate()
        Dim b As New Bridge
        Dim listbox As NetBoxImpl = b.Factory.FactoryImpl.CreateBoxImpl(New List(Of Integer) From {1, 2, 3, 4})
        Dim hint As Integer, ex As NetBoxImpl = Nothing
        Dim evens As NetBoxImpl = listbox.GetNetTypeImpl().InvokeMember(listbox, b.Context, "FindAll", 0, {ProcedureBox(b, Function(a) CInt(a(0)) Mod 2 = 0)}, Nothing, hint, ex)
        Assert.Null(ex)
        Assert.Equal({2, 4}, DirectCast(evens.GetValueRaw(), List(Of Integer)))

        Dim predicate As NetTypeImpl = b.Factory.FactoryImpl.GetNetTypeImpl(GetType(Predicate(Of Integer)))
        Dim bool As NetTypeImpl = b.Factory.FactoryImpl.CreateAliasNetType("System.Boolean", "Boolean", &H100000)
        Dim int As NetTypeImpl = b.Factory.FactoryImpl.CreateAliasNetType("System.Int32", "Integer", &H100008)
        Dim str As NetTypeImpl = b.Factory.FactoryImpl.CreateAliasNetType("System.String", "String", &H200000)
        Assert.True(predicate.ValidateDelegate({bool, int}, {bool.VT, int.VT}))
        Assert.False(predicate.ValidateDelegate({bool, int, int}, {bool.VT, int.VT, int.VT}))
        Assert.False(predicate.ValidateDelegate({str, int}, {str.VT, int.VT}))
        Assert.False(predicate.ValidateDelegate({bool, str}, {bool.VT, str.VT}))
    End Sub

    ''' <summary>
    ''' A delegate the host makes for its procedure (CreateNetDelegate): ByRef arguments the
    ''' procedure writes come back to the caller and its result is converted to the return type;
    ''' the same procedure and type give the same wrapper.
    ''' </summary>
    <Fact>
    Public Sub ByRefParameterIsWrittenBack()
        Dim b As New Bridge
        Dim pointer As IntPtr = b.Callback.RegisterProcedure(Function(a)
                                                                  a(0) = CInt(a(0)) + CInt(a(1))
                                                                  Return CShort(a(0))
                                                              End Function)
        Dim wrapper As NetBoxImpl = b.Factory.FactoryImpl.CreateNetDelegate(pointer, GetType(Accumulate))
        Dim add As Accumulate = DirectCast(DirectCast(wrapper.GetValueRaw(), _DelegateWrapper).GetDelegate(), Accumulate)
        Dim total As Integer = 5
        Assert.Equal(12L, add(total, 7))
        Assert.Equal(12, total)
        Assert.Same(wrapper.GetValueRaw(), b.Factory.FactoryImpl.CreateNetDelegate(pointer, GetType(Accumulate)).GetValueRaw())
    End Sub

    ''' <summary>
    ''' A script procedure handles a .NET event: added, the event raised, the queued call run by
    ''' FirePendingEvent with the event's arguments; after RemoveHandler, and after
    ''' ReleaseNetDelegates, raising it queues nothing.
    ''' </summary>
    <Fact>
    Public Sub ScriptProcedureHandlesAnEvent()
        Dim b As New Bridge
        Dim items As New ObservableCollection(Of Integer)
        Dim source As NetBoxImpl = b.Factory.FactoryImpl.CreateBoxImpl(items)
        Dim calls As New List(Of Object())
        Dim pointer As IntPtr = b.Callback.RegisterProcedure(Function(a)
                                                                  calls.Add(a)
                                                                  Return Nothing
                                                              End Function)
        Dim eventinfo As NetBoxImpl = source.GetEventInfo("collectionchanged")
        Dim handlers As NetBoxImpl = Nothing
        Dim handler As NetBoxImpl = eventinfo.ManageNetDelegates(handlers, pointer, eventinfo)

        source.AddRemoveHandler(eventinfo, handler, True)
        items.Add(5)
        Assert.Empty(calls)
        Assert.False(b.Factory.FactoryImpl.FirePendingEvent())
        Assert.Equal(1, calls.Count)
        Assert.Same(items, calls(0)(0))
        Assert.Equal(5, DirectCast(calls(0)(1), NotifyCollectionChangedEventArgs).NewItems(0))

        source.AddRemoveHandler(eventinfo, handler, False)
        items.Add(6)
        Assert.False(b.Factory.FactoryImpl.FirePendingEvent())
        Assert.Equal(1, calls.Count)

        source.AddRemoveHandler(eventinfo, handler, True)
        handlers.ReleaseNetDelegates()
        items.Add(7)
        Assert.False(b.Factory.FactoryImpl.FirePendingEvent())
        Assert.Equal(1, calls.Count)
    End Sub
End Class
