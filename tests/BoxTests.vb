Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports FendaLin.Basic
Imports NETCOMMANDLib
Imports Xunit

''' <summary>A host module: the host hands it out as its own module proxy.</summary>
Public Class ComparableModule
    ''' <summary>
    ''' Counts the calls to CompareTo, so the module-cast test can check that one call through the
    ''' bridge reached this very instance.
    ''' </summary>
    Public Calls As Integer
    Public Function CompareTo(ByVal other As Object) As Integer
        Calls += 1
        ' The argument is unboxed with CInt and 7 is taken off it, so CompareTo(10) gives 3, the
        ' value the module-cast test expects back.
        Return CInt(other) - 7
    End Function
End Class

''' <summary>
''' Tests of the bridge's value boxes, casts, arrays, exception boxes and host rule callbacks; each
''' test builds its own Bridge, so no state carries over between tests.
''' </summary>
Public Class BoxTests
    ''' <summary>A bridge whose host registered its Integer and String aliases.</summary>
    Private Shared Function NewBridge() As Bridge
        ' Registering the Integer and String aliases on the callback lets the bridge find them
        ' again by name, and the VB names and VTs asserted below depend on them.
        Dim b As New Bridge
        b.Callback.RegisterType(b.Factory.FactoryImpl.CreateAliasNetType("System.Int32", "Integer", &H100008))
        b.Callback.RegisterType(b.Factory.FactoryImpl.CreateAliasNetType("System.String", "String", &H200000))
        Return b
    End Function

    ''' <summary>Validates a member for the arguments' types, then invokes it; errors come in ex.</summary>
    Private Shared Function Invoke(ByVal b As Bridge, ByVal t As NetTypeImpl, ByVal target As NetBoxImpl, ByVal name As String, ByVal kind As Short, ByRef ex As NetBoxImpl, ByVal ParamArray args() As Object) As NetBoxImpl
        ' Each argument's type is resolved from its own runtime type's full name, so a test passes
        ' plain values and the overload follows from them; passing 9 resolves System.Int32.
        Dim types() As NetTypeImpl = Array.ConvertAll(args, Function(a) b.Resolve(a.GetType().FullName))
        Dim lb As Boolean
        ' An empty argument list reaches Validate as Nothing rather than an empty array, as the
        ' host does; a refused member makes Validate throw, which the rule tests rely on.
        Dim member = t.Validate(b.Context, name, kind, If(args.Length = 0, Nothing, types), Array.ConvertAll(types, Function(a) a.VT()), Nothing, lb)
        ' Each argument is boxed, no by-ref mask and no nullable flag are passed, and an error
        ' raised by the call itself comes back in ex instead of being thrown.
        Return member.InvokeMember(target, kind, Array.ConvertAll(args, Function(a) b.Box(a)), 0, False, ex)
    End Function

    <Fact>
    Public Sub RedimKeepsAnIntegerArrayAndElementsWriteBack()
        Dim b = NewBridge()
        Dim inttype = b.Resolve("System.Int32")
        Dim arr = b.Factory.FactoryImpl.CreateBoxImpl()
        inttype.RedimArray(arr, {5})
        arr.SetIndexed({4}, b.Box(42))
        ' The bound given is an element count, not a VB upper bound: {8} gives GetUbound 7,
        ' element 4 keeps its 42, and the new tail is filled with 0.
        inttype.RedimArray(arr, {8})
        Assert.Equal(7, arr.GetUbound(0))
        Assert.Equal(42, arr.GetIndexed({4}).GetValueRaw())
        Assert.Equal(0, arr.GetIndexed({7}).GetValueRaw())
        ' The array's VT is the element VT &H100008 with &H10000000 added for rank 1, which gives
        ' &H10100008.
        Assert.Equal(&H10100008, arr.GetNetTypeImpl().VT())
        Assert.Equal(&H100008, arr.GetElementNetTypeImpl().VT())

        ' A value-type element taken by GetIndexed2 and changed by a member lands in the array.
        Dim entrytype = b.Resolve("System.Collections.DictionaryEntry")
        arr = b.Factory.FactoryImpl.CreateBoxImpl()
        entrytype.RedimArray(arr, {3})
        Dim ex As NetBoxImpl = Nothing
        ' Kind 2 sets Key on element 1 through the box that GetIndexed2 gives; DictionaryEntry is
        ' a structure, so reading the array itself afterwards shows whether the write went back.
        Invoke(b, entrytype, arr.GetIndexed2({1}), "Key", 2, ex, 9)
        Assert.Null(ex)
        Assert.Equal(9, DirectCast(arr.AsArray().GetValue(1), DictionaryEntry).Key)
    End Sub

    <Fact>
    Public Sub ArrayBoundsRankAndRedimOfTheLastDimension()
        Dim b = NewBridge()
        Dim inttype = b.Resolve("System.Int32")
        ' GetLbound and GetUbound take a zero-based dimension, so dimension 1 of this 2 by 3 array
        ' runs from 0 to 2.
        Dim arr = b.Box(New Integer(,) {{1, 2, 3}, {4, 5, 6}})
        Assert.Equal(2, arr.GetRank())
        Assert.Equal(0, arr.GetLbound(1))
        Assert.Equal(2, arr.GetUbound(1))
        ' Only the last dimension changes here: {2, 2} cuts each row to two elements, and {2, 4}
        ' pads each row with zeros while the rows keep their values.
        inttype.RedimArray(arr, {2, 2})
        Assert.Equal(New Integer(,) {{1, 2}, {4, 5}}, arr.AsArray())
        inttype.RedimArray(arr, {2, 4})
        Assert.Equal(New Integer(,) {{1, 2, 0, 0}, {4, 5, 0, 0}}, arr.AsArray())
        ' AsArray on a box that doesn't hold an array throws InvalidCastException instead of
        ' giving Nothing.
        Assert.Throws(Of InvalidCastException)(Function() b.Box(1).AsArray())

        ' An array type has its element's VT with the rank in the high bits, however it is reached.
        Dim rank2 = inttype.CreateArrayNetTypeImpl(2)
        ' Rank 2 puts &H20000000 over the element VT &H100008.
        Assert.Equal(&H20100008, rank2.VT())
        ' The name form "System.Int32[,]" has to give the same VT and VB alias as the type built
        ' from its element type.
        Dim resolved = b.Resolve("System.Int32[,]")
        Assert.Equal(rank2.VT(), resolved.VT())
        Assert.Equal(rank2.VBAlias(), resolved.VBAlias())
    End Sub

    <Fact>
    Public Sub EnumeratorWalksToItsEndAndResets()
        Dim b = NewBridge()
        ' A boxed List gives an enumerator box: two MoveNext calls succeed, the third gives False,
        ' and Reset starts again at "a".
        Dim e = b.Box(New List(Of String) From {"a", "b"}).GetEnumerator()
        Assert.True(e.EnumeratorMoveNext())
        Assert.Equal("a", e.EnumeratorCurrent().ToString())
        Assert.True(e.EnumeratorMoveNext())
        Assert.False(e.EnumeratorMoveNext())
        e.EnumeratorReset()
        Assert.True(e.EnumeratorMoveNext())
        Assert.Equal("a", e.EnumeratorCurrent().ToString())
    End Sub

    <Fact>
    Public Sub ConversionsFormattingCopyAndStringBuilders()
        Dim b = NewBridge()
        Dim text = b.Box("1,5")
        ' The culture is passed on each call; under de-DE the comma is the decimal separator, so
        ' "1,5" gives 1.5.
        Assert.Equal(1.5, text.ToDouble(New CultureInfo("de-DE")))
        Assert.Equal(42, b.Box("42").ToInt32(CultureInfo.InvariantCulture))
        Dim number = b.Box(255)
        Assert.Equal("FF", number.Format("X"))
        ' GetTypeName(False) gives the registered VB alias and GetTypeName(True) gives the full
        ' .NET name.
        Assert.Equal("Integer", number.GetTypeName(False))
        Assert.Equal("System.Int32", number.GetTypeName(True))
        Assert.Equal(TypeCode.Int32, number.GetTypeCode())
        Assert.Equal("255", number.ToString2())
        ' An empty box prints as "Nothing" rather than as an empty string.
        Assert.Equal("Nothing", b.Factory.FactoryImpl.CreateBoxImpl().ToString2())
        Assert.True(number.Copy().Equals(number))
        ' Equals doesn't convert between a Char and a String of the same text, so the two boxes
        ' differ.
        Assert.False(b.Box("a"c).Equals(b.Box("a")))

        Dim sb = b.Box(New Text.StringBuilder("abc", 40))
        ' SetStringBuilderValue replaces the text and keeps the capacity of 40; a box that holds
        ' no StringBuilder reports a capacity of 0.
        sb.SetStringBuilderValue("xyz")
        Assert.Equal("xyz", sb.ToString())
        Assert.Equal(40, sb.GetStringBuilderCapacity())
        Assert.Equal(0, text.GetStringBuilderCapacity())
    End Sub

    <Fact>
    Public Sub BoxCastConvertsAndWrapsAsNullable()
        Dim b = NewBridge()
        ' Kind 0 converts, so String "5" becomes an Integer 5 and not a string still typed as
        ' text.
        Dim converted = b.Resolve("System.Int32").BoxCast(b.Box("5"), 0)
        Assert.Equal(5, Assert.IsType(Of Integer)(converted.GetValueRaw()))
        Dim nullable = b.Resolve("System.Nullable`1[System.Int32]")
        ' NullableVT of Nullable(Of Int32) is the underlying Int32 VT, &H100008.
        Assert.Equal(&H100008, nullable.NullableVT())
        Dim small = b.Box(CShort(3))
        ' WrapAsNullable changes the box in place, so the Short 3 comes out as an Integer 3.
        nullable.WrapAsNullable(small)
        Assert.Equal(3, Assert.IsType(Of Integer)(small.GetValueRaw()))
    End Sub

    <Fact>
    Public Sub CastKinds()
        Dim b = NewBridge()
        ' Convert: an enum, a conversion operator.
        Assert.Equal(DayOfWeek.Friday, Assert.IsType(Of DayOfWeek)(b.Resolve("System.DayOfWeek").BoxCast(b.Box(5), 0).GetValueRaw()))
        ' Integer 5 reaches Decimal through a conversion, and in the line above DayOfWeek.Friday
        ' through the enum.
        Assert.Equal(5D, Assert.IsType(Of Decimal)(b.Resolve("System.Decimal").BoxCast(b.Box(5), 0).GetValueRaw()))
        ' Inherits keeps the value or throws; implements gives Nothing; other kinds give Nothing.
        Dim text = b.Box("5")
        Assert.Equal("5", b.Resolve("System.IComparable").BoxCast(text, 1).GetValueRaw())
        Dim disposable = b.Resolve("System.IDisposable")
        ' String doesn't implement IDisposable, so kind 1 throws for this box while kinds 2 and 3
        ' give Nothing for it.
        Assert.Throws(Of InvalidCastException)(Function() disposable.BoxCast(text, 1))
        Assert.Null(disposable.BoxCast(text, 2))
        Assert.Null(disposable.BoxCast(text, 3))
    End Sub

    <Fact>
    Public Sub ModuleCastToAnInterfaceReachesTheModule()
        Dim b = NewBridge()
        Dim comparable = b.Resolve("System.IComparable")
        Dim mine As New ComparableModule
        ' The callback has to know the object as a module before ModuleCast; the unregistered
        ' instance below gets no cast.
        b.Callback.RegisterModule(mine)
        Dim punk = Marshal.GetIUnknownForObject(mine)
        Dim cast = b.Factory.FactoryImpl.ModuleCast(punk, comparable)
        ' Releasing the pointer balances GetIUnknownForObject, and the call below still reaches
        ' the module after the release.
        Marshal.Release(punk)
        Dim ex As NetBoxImpl = Nothing
        ' The cast box is the target of an ordinary method call (kind 0): CompareTo(10) runs on
        ' the module and gives 10 - 7 = 3.
        Dim result = Invoke(b, comparable, cast, "CompareTo", 0, ex, 10)
        Assert.Null(ex)
        Assert.Equal(3, result.GetValueRaw())
        Assert.Equal(1, mine.Calls)

        ' An object the host doesn't know as a module gives no cast.
        punk = Marshal.GetIUnknownForObject(New ComparableModule)
        Assert.Null(b.Factory.FactoryImpl.ModuleCast(punk, comparable))
        Marshal.Release(punk)
    End Sub

    <Fact>
    Public Sub ExceptionBoxesCarryTheInnermostException()
        Dim b = NewBridge()
        Dim f = b.Factory.FactoryImpl
        Dim com = f.CreateCOMException(&H80004005, "Script", "failed", "help.chm", 12)
        ' ThrowException raises a COMException that carries the code, source and message, with the
        ' help file and context joined by "#" into "help.chm#12".
        Dim thrown = Assert.Throws(Of COMException)(Sub() com.ThrowException())
        Assert.Equal("help.chm#12", thrown.HelpLink)
        Assert.Equal(&H80004005, thrown.ErrorCode)
        Assert.Equal("Script", thrown.Source)
        Assert.Equal("failed", thrown.Message)
        ' A failing HRESULT gives an exception box and 0 gives Nothing, which lets a caller test
        ' success without unboxing.
        Assert.IsType(Of ArgumentException)(f.GetException(&H80070057, IntPtr.Zero).GetValueRaw())
        Assert.Null(f.GetException(0, IntPtr.Zero))

        Dim ex As NetBoxImpl = Nothing
        ' Int32.Parse("x") fails inside the call, so the FormatException lands in ex, and
        ' ThrowException rethrows it with its own type.
        Invoke(b, b.Resolve("System.Int32"), Nothing, "Parse", 32, ex, "x")
        Assert.Throws(Of FormatException)(Sub() ex.ThrowException())
        ' Given a TargetInvocationException and True, the box holds the inner exception, as the
        ' message "inner" shows.
        Dim inner As New NetBoxImpl(f, New TargetInvocationException(New ArgumentException("inner")), True)
        Assert.Equal("inner", DirectCast(inner.GetValueRaw(), Exception).Message)
    End Sub

    ''' <summary>The host's rules, handed over through GetInitData: File, StringBuilder, Exit, Shell and Kill refused.</summary>
    Private Class HostRules
        ''' <summary>
        ''' Holds the factory's own checks, handed over by SetCallbacks; AllowMember calls Check, so
        ''' it needs SetCallbacks to have run first.
        ''' </summary>
        Public Checks As Hashtable
        ''' <summary>
        ''' Receives the exception passed to the factory's ThrowTerminatedException, so a test can
        ''' see it arrive unchanged.
        ''' </summary>
        Public Terminated As Exception

        Public Sub New(ByVal f As NetFactoryImpl)
            ' The host fills the table GetInitData gives with delegates keyed by name; a later
            ' GetInitData gives Nothing, as HostRulesReachTheirChecks asserts, so the table is
            ' filled at once here.
            Dim init = DirectCast(f.GetInitData(), Hashtable)
            init("AllowType") = New Func(Of Type, Boolean)(Function(t) t IsNot GetType(IO.File) AndAlso t IsNot GetType(Text.StringBuilder))
            ' Exit is refused, and so are the members of the types the factory refuses.
            init("AllowMember") = New Func(Of Type, MemberInfo, Boolean)(Function(t, mi) mi.Name <> "Exit" AndAlso Check("IsTypeAllowed", mi.DeclaringType))
            init("AllowBuiltin") = New Func(Of String, Boolean)(Function(name) name <> "Shell")
            init("IsDynamicAllowed") = New Func(Of Type, String, Boolean)(Function(t, name) name <> "Kill")
            init("SetCallbacks") = New Action(Of Hashtable)(Sub(table) Checks = table)
            init("ThrowTerminatedException") = New Action(Of Exception)(Sub(e) Terminated = e)
        End Sub

        ''' <summary>One of the factory's own checks that SetCallbacks handed over.</summary>
        Public Function Check(Of T)(ByVal name As String, ByVal value As T) As Boolean
            ' T must match the stored check's argument type or DirectCast throws;
            ' Check("IsBuiltinAllowed", "Shell") needs a Func(Of String, Boolean).
            Return DirectCast(Checks(name), Func(Of T, Boolean))(value)
        End Function
    End Class

    <Fact>
    Public Sub HostRulesReachTheirChecks()
        Dim f = NewBridge().Factory.FactoryImpl
        Dim rules As New HostRules(f)
        ' With the rules just installed, the token Kill is refused and Print is allowed.
        Assert.False(f.IsTokenAllowed("Kill"))
        Assert.True(f.IsTokenAllowed("Print"))
        Assert.Null(f.GetInitData())
        ' The factory's IsBuiltinAllowed gives False for Shell, the same answer as the host's
        ' AllowBuiltin rule.
        Assert.False(rules.Check("IsBuiltinAllowed", "Shell"))
        Dim stop_ As New OperationCanceledException
        ' The factory passes the same exception object to the host's action instead of throwing
        ' it.
        f.ThrowTerminatedException(stop_)
        Assert.Same(stop_, rules.Terminated)
    End Sub

    <Fact>
    Public Sub RuleRefusesATypeAndAMember()
        Dim b = NewBridge()
        Dim rules As New HostRules(b.Factory.FactoryImpl)
        Dim matches As Integer
        ' A refused type doesn't resolve and counts no matches at all, so it can't be told from an
        ' unknown name.
        Assert.Null(b.Context.ResolveNetTypeImpl("System.IO.File", matches))
        Assert.Equal(0, matches)
        Dim file = b.Box(GetType(IO.File)).AsNetType()
        Dim ex As NetBoxImpl = Nothing
        ' Reaching File through a boxed System.Type doesn't get past the rule: Validate throws
        ' "Call not allowed." before any call runs.
        Assert.Equal("Call not allowed.", Assert.Throws(Of Exception)(Function() Invoke(b, file, Nothing, "Delete", 32, ex, "x")).Message)
        Dim env = b.Resolve("System.Environment")
        Assert.Equal("Call not allowed.", Assert.Throws(Of Exception)(Function() Invoke(b, env, Nothing, "Exit", 32, ex, 1)).Message)
        ' Kind 33 reads the shared NewLine property; Environment itself is allowed, and only its
        ' Exit member is refused.
        Assert.Equal(Environment.NewLine, Invoke(b, env, Nothing, "NewLine", 33, ex).GetValueRaw())
        ' A method declared As Object is refused by the type of what it gives.
        Dim values = b.Box(New Object() {New Text.StringBuilder})
        ' GetValue is declared As Object, so the StringBuilder is refused only once the call
        ' returns, and the refusal comes back in ex instead of being thrown.
        Invoke(b, b.Resolve("System.Array"), values, "GetValue", 0, ex, 0)
        Assert.Equal("Type System.Text.StringBuilder is not allowed.", DirectCast(ex.GetValueRaw(), Exception).Message)
    End Sub

    <Fact>
    Public Sub ScriptableAttributeOpensOnlyMarkedTypesAndMembers()
        Dim b = NewBridge()
        ' The assembly is added to the user list (0, 1); only its marked types and members become
        ' visible.
        b.Context.AddAssembly(0, 1, b.Factory.FactoryImpl.LoadAssembly("Scriptable"))
        Dim matches As Integer
        Assert.Null(b.Context.ResolveNetTypeImpl("Scripted.Unmarked", matches))
        Dim marked = b.Resolve("Scripted.Marked")
        Dim ex As NetBoxImpl = Nothing
        ' An empty name with kind 32 constructs the type, as with New StringBuilder in the host.
        Dim obj = Invoke(b, marked, Nothing, "", 32, ex)
        Assert.Equal("hello", Invoke(b, marked, obj, "Hello", 0, ex).GetValueRaw())
        ' A member giving a refused type, or inherited from an unmarked type, is refused.
        Assert.Throws(Of Exception)(Function() Invoke(b, marked, obj, "Hidden", 0, ex))
        ' ToString is inherited from Object, which carries no mark, so it is refused too.
        Assert.Throws(Of Exception)(Function() Invoke(b, marked, obj, "ToString", 0, ex))
        ' A refused type coming back as Object is refused on the invoke path.
        Invoke(b, marked, obj, "Anything", 0, ex)
        ' The refusal names the type it refused, and the message contains "is not allowed".
        Assert.Contains("is not allowed", DirectCast(ex.GetValueRaw(), Exception).Message)
    End Sub

    <Fact>
    Public Sub DebugOutputOfAScriptReachesTheHost()
        Dim b = NewBridge()
        Dim debug = b.Resolve("FendaLin.Basic._Debug")
        Dim ex As NetBoxImpl = Nothing
        Invoke(b, debug, Nothing, "Write", 32, ex, "a")
        Invoke(b, debug, Nothing, "WriteLine", 32, ex, "b")
        Invoke(b, debug, Nothing, "Clear", 32, ex)
        ' Write and WriteLine join into "ab" and a line end, and Clear reaches the host, whose
        ' output shows it as "[clear]".
        Assert.Equal("ab" & b.Output.NewLine & "[clear]" & b.Output.NewLine, b.Output.ToString())
    End Sub

    <Fact>
    Public Sub NetUtil2BoxesAValueThroughAnINetUtilPointer()
        Dim b = NewBridge()
        Dim pointer = Marshal.GetIUnknownForObject(b.Factory.NetUtil)
        ' NetUtil2 takes a raw INetUtil pointer together with a value and boxes the value through
        ' that pointer.
        Dim nb = New NetUtil2().CreateBox(pointer, 17)
        Marshal.Release(pointer)
        Assert.Equal(17, NetBox.Impl(nb).GetValueRaw())
    End Sub

    <Fact>
    Public Sub CleanupStartsAndStops()
        Dim f = NewBridge().Factory.FactoryImpl
        ' Cleanup(False) gives True on each call and Cleanup(True) gives False on each call, so
        ' repeated calls give the same answer.
        Assert.True(f.Cleanup(False))
        Assert.True(f.Cleanup(False))
        Assert.False(f.Cleanup(True))
        Assert.False(f.Cleanup(True))
    End Sub
End Class
