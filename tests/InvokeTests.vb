Imports Xunit
Imports FendaLin.Basic
Imports NETCOMMANDLib

''' <summary>A user type with operators and the parameter shapes the invoke rules treat apart.</summary>
Public Class InvokeProbe
    ''' <summary>
    ''' Read by kind 1 and written by kind 2 in the property test: after the write of 4 the read
    ''' returns 4. Its value is also what the operator tests compare.
    ''' </summary>
    Public Cents As Integer
    ''' <summary>
    ''' Written only through InvokeProbeChild in the tests, so the shared setter must be found on
    ''' the base type.
    ''' </summary>
    Public Shared Property Level As Integer

    ''' <summary>
    ''' Every value the operators return is built through this constructor, so Cents holds each
    ''' result.
    ''' </summary>
    Public Sub New(ByVal cents As Integer)
        Me.Cents = cents
    End Sub

    ''' <summary>
    ''' Reached by ValidateDyadicOp with NetDyadicOp.Add and not by name. Five cents plus seven
    ''' cents gives a probe holding 12.
    ''' </summary>
    Public Shared Operator +(ByVal a As InvokeProbe, ByVal b As InvokeProbe) As InvokeProbe
        Return New InvokeProbe(a.Cents + b.Cents)
    End Operator

    ''' <summary>
    ''' Reached by ValidateMonadicOp with NetMonadicOp.Neg. A probe of 5 becomes a probe of -5.
    ''' </summary>
    Public Shared Operator -(ByVal a As InvokeProbe) As InvokeProbe
        Return New InvokeProbe(-a.Cents)
    End Operator

    ''' <summary>
    ''' Each Pick overload returns its parameter type's name, so a test can read which overload won.
    ''' A Short argument lands here, ahead of the Double overload.
    ''' </summary>
    Public Shared Function Pick(ByVal x As Integer) As String
        Return "Integer"
    End Function
    Public Shared Function Pick(ByVal x As Double) As String
        Return "Double"
    End Function
    Public Shared Function Pick(ByVal x As String) As String
        Return "String"
    End Function

    ''' <summary>
    ''' Encodes both arguments in one number: a times 100 plus b. A call with 5 alone gives 507, and
    ''' a call with 5 and 1 gives 501.
    ''' </summary>
    Public Shared Function Opt(ByVal a As Integer, Optional ByVal b As Integer = 7) As Integer
        Return a * 100 + b
    End Function

    ''' <summary>
    ''' Shows how arguments are packed. Three loose values sum to 6, no arguments give an empty
    ''' array and 0, and an Integer array passed whole sums its items.
    ''' </summary>
    Public Shared Function Sum(ByVal ParamArray xs() As Integer) As Integer
        Return xs.Sum()
    End Function

    ''' <summary>
    ''' A Nothing text adds nothing after the colon, so (2, Nothing) gives "2:".
    ''' </summary>
    Public Shared Function Label(ByVal n As Integer, ByVal text As String) As String
        Return n & ":" & text
    End Function
End Class

Namespace ProbeExtensions
    ''' <summary>Two overloads, one with fewer parameters than a call that the other takes.</summary>
    Public Module Scaling
        ''' <summary>
        ''' The three-argument form, counting the extended probe. A probe of 10 with 3.0 and 2.0
        ''' converted to 3 and 2 gives 10*3+2 = 32.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function Scaled(ByVal p As InvokeProbe, ByVal a As Integer, ByVal b As Integer) As Integer
            Return p.Cents * a + b
        End Function

        ''' <summary>
        ''' Returns -1 so that a result of 32 proves the two-parameter overload was chosen over this
        ''' ParamArray one.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function Scaled(ByVal p As InvokeProbe, ByVal ParamArray xs() As Integer) As Integer
            Return -1
        End Function
    End Module
End Namespace

''' <summary>A shared property reached only through the base type.</summary>
Public Class InvokeProbeChild
    Inherits InvokeProbe
    ''' <summary>
    ''' Passes 0 to the base constructor; only the type matters to the tests, never an instance.
    ''' </summary>
    Public Sub New()
        MyBase.New(0)
    End Sub
End Class

''' <summary>
''' Exercises validation and invocation of members, operators and late-bound calls on the bridge.
''' xUnit builds a new instance for each test, so each test starts from a fresh Bridge and context.
''' </summary>
Public Class InvokeTests
    ''' <summary>
    ''' Shared by all helpers of one test. Imports and assemblies added to its context carry over to
    ''' later calls in the same test.
    ''' </summary>
    Private ReadOnly bridge_ As New Bridge

    ''' <summary>
    ''' Wraps the value directly through the factory, without the host's INetUtil box that
    ''' Bridge.Box uses.
    ''' </summary>
    Private Function Box(ByVal value As Object) As NetBoxImpl
        Return bridge_.Factory.FactoryImpl.CreateBoxImpl(value)
    End Function

    ''' <summary>
    ''' Passes Nothing as the second argument to FindOrCreateNetTypeImpl.
    ''' </summary>
    Private Function TypeOf_(ByVal t As Type) As NetTypeImpl
        Return bridge_.Factory.FactoryImpl.FindOrCreateNetTypeImpl(t, Nothing)
    End Function

    ''' <summary>Validates as the host does, with the argument types of the boxed values.</summary>
    Private Function Validate(ByVal typeimpl As NetTypeImpl, ByVal name As String, ByVal kind As Short, ByVal args() As NetBoxImpl) As NetMemberImpl
        Dim types() As NetTypeImpl = Array.ConvertAll(args, Function(a) If(a Is Nothing, Nothing, TypeOf_(a.GetValueRaw().GetType())))
        Dim latebound As Boolean
        ' An empty argument list is passed as Nothing instead of an empty array of types.
        Return typeimpl.Validate(bridge_.Context, name, kind, If(args.Length = 0, Nothing, types), Array.ConvertAll(types, Function(t) If(t Is Nothing, 0, t.VT())), Nothing, latebound)
    End Function

    ''' <summary>Validates, then invokes; the value comes back, an error is raised from Ex.</summary>
    Private Function Run(ByVal typeimpl As NetTypeImpl, ByVal target As NetBoxImpl, ByVal name As String, ByVal kind As Short, ByVal ParamArray args() As NetBoxImpl) As Object
        Dim byrefs As Integer
        ' The ByRef count is not returned to callers of Run.
        Return Invoke(Validate(typeimpl, name, kind, args), target, kind, args, byrefs)
    End Function

    Private Function Invoke(ByVal member As NetMemberImpl, ByVal target As NetBoxImpl, ByVal kind As Short, ByVal args() As NetBoxImpl, ByRef byrefs As Integer) As Object
        Dim nullable As Boolean
        Dim ex As NetBoxImpl = Nothing
        Dim result As NetBoxImpl = member.InvokeMember(target, kind, args, byrefs, nullable, ex)
        ' Rethrows the exception the invoke handed back, so Assert.Throws sees its own type.
        If ex IsNot Nothing Then Throw DirectCast(ex.GetValueRaw(), Exception)
        ' Returns the unwrapped value of the result box.
        Return NetBoxImpl.Value(result)
    End Function

    Private Function User(ByVal name As String) As NetTypeImpl
        ' Adds the assembly holding InvokeProbe to the context, so its types resolve by short
        ' name.
        bridge_.Context.AddAssembly(0, 1, Box(GetType(InvokeProbe).Assembly))
        Return bridge_.Resolve(name)
    End Function

    <Fact>
    Public Sub StringBuilderIsBuiltAppendedToAndReadBack()
        bridge_.Context.AddImport("System.Text")
        Dim sbtype As NetTypeImpl = bridge_.Resolve("StringBuilder")
        ' Kind 32 with an empty name builds a new StringBuilder from "ab"; the box wraps it for
        ' later calls.
        Dim sb As NetBoxImpl = Box(Run(sbtype, Nothing, "", 32, Box("ab")))
        Run(sbtype, sb, "Append", 0, Box("cd"))
        Run(sbtype, sb, "Append", 0, Box(5))
        ' The (Char, Integer) overload repeats the character. "ab", "cd", "5" and "xxx" give
        ' "abcd5xxx", 8 characters.
        Run(sbtype, sb, "Append", 0, Box("x"c), Box(3))
        Assert.Equal("abcd5xxx", Run(sbtype, sb, "ToString", 0))
        Assert.Equal(8, Run(sbtype, sb, "Length", 1))
    End Sub

    <Fact>
    Public Sub OverloadsArePickedByArgumentTypes()
        Dim probe As NetTypeImpl = User("InvokeProbe")
        Assert.Equal("Integer", Run(probe, Nothing, "Pick", 32, Box(1)))
        Assert.Equal("Double", Run(probe, Nothing, "Pick", 32, Box(1.5)))
        Assert.Equal("String", Run(probe, Nothing, "Pick", 32, Box("s")))
        ' A Short widens to Integer before Double; an untyped argument prefers Double.
        Assert.Equal("Integer", Run(probe, Nothing, "Pick", 32, Box(CShort(1))))
        Dim math As NetTypeImpl = bridge_.Resolve("System.Math")
        Dim untyped As NetTypeImpl = TypeOf_(GetType(Object))
        ' The argument is typed only as Object, so the choice among the Abs overloads falls to the
        ' untyped rule. Abs(-3) therefore comes back as the Double 3.0.
        Dim abs As NetMemberImpl = math.Validate(bridge_.Context, "Abs", 32, {untyped}, {untyped.VT()}, Nothing, False)
        Assert.Equal(3.0, Invoke(abs, Nothing, 32, {Box(-3)}, 0))
        Assert.Equal(4.5, Run(math, Nothing, "Max", 32, Box(3.5), Box(4.5)))
        ' No Max overload takes one argument, so validation throws before any invoke.
        Assert.Throws(Of ArgumentException)(Function() Validate(math, "Max", 32, {Box(3)}))
        ' No constructor takes a TimeSpan; of those that take one untyped argument, the best
        ' (Integer) is chosen, not the last (String).
        Dim sbtype As NetTypeImpl = bridge_.Resolve("System.Text.StringBuilder")
        Assert.Equal("System.Int32", Validate(sbtype, "", 32, {Box(TimeSpan.Zero)}).ParameterNetType(0).Name())
    End Sub

    <Fact>
    Public Sub ByRefArgumentsAreCopiedBackIntoTheHostsBoxes()
        Dim text As NetBoxImpl = Box("42")
        Dim result As NetBoxImpl = Box(0)
        Dim args() As NetBoxImpl = {text, result}
        Dim byrefs As Integer
        ' TryParse writes its out argument back into the caller's box. byrefs comes back as 2, the
        ' result box holds 42 and the text box keeps "42".
        Assert.Equal(True, Invoke(Validate(bridge_.Resolve("System.Int32"), "TryParse", 32, args), Nothing, 32, args, byrefs))
        Assert.Equal(2, byrefs)
        Assert.Equal(42, result.GetValueRaw())
        Assert.Equal("42", text.GetValueRaw())
    End Sub

    <Fact>
    Public Sub OptionalParametersAreLeftOutAndParamArraysPacked()
        Dim probe As NetTypeImpl = User("InvokeProbe")
        Assert.Equal(507, Run(probe, Nothing, "Opt", 32, Box(5)))
        Assert.Equal(501, Run(probe, Nothing, "Opt", 32, Box(5), Box(1)))
        Assert.Equal(6, Run(probe, Nothing, "Sum", 32, Box(1), Box(2), Box(3)))
        Assert.Equal(0, Run(probe, Nothing, "Sum", 32))
        Assert.Equal(5, Run(probe, Nothing, "Sum", 32, Box(New Integer() {2, 3})))
        Assert.Equal("a,b,c", Run(bridge_.Resolve("System.String"), Nothing, "Join", 32, Box(","), Box("a"), Box("b"), Box("c")))
        ' Late bound, an argument the binder converts: with the optional one left out, and beside
        ' Nothing.
        Dim hint As Integer
        Dim ex As NetBoxImpl = Nothing
        ' The binder converts 2.5 to the Integer 2 and fills the optional b with 7, giving 207.
        Assert.Equal(207, probe.InvokeMember(Nothing, bridge_.Context, "Opt", 32, {Box(2.5)}, Nothing, hint, ex).GetValueRaw())
        ' Nothing is taken as the text argument, beside the converted 2.5.
        Assert.Equal("2:", probe.InvokeMember(Nothing, bridge_.Context, "Label", 32, {Box(2.5), Box(Nothing)}, Nothing, 0, ex).GetValueRaw())
        Assert.Null(ex)
    End Sub

    <Fact>
    Public Sub PropertiesFieldsAndIndexersAreReadAndWritten()
        Dim listtype As NetTypeImpl = bridge_.Resolve("System.Collections.Generic.List`1[System.Int32]")
        Dim list As NetBoxImpl = Box(Run(listtype, Nothing, "", 32))
        Run(listtype, list, "Add", 0, Box(5))
        Run(listtype, list, "Add", 0, Box(7))
        ' A kind 2 write to Item takes the index first and the value last, so list(0) becomes 9.
        Run(listtype, list, "Item", 2, Box(0), Box(9))
        Assert.Equal(9, Run(listtype, list, "Item", 1, Box(0)))
        Assert.Equal(2, Run(listtype, list, "Count", 1))

        Dim probe As NetTypeImpl = User("InvokeProbe")
        Dim value As NetBoxImpl = Box(New InvokeProbe(3))
        Run(probe, value, "Cents", 2, Box(4))
        Assert.Equal(4, Run(probe, value, "Cents", 1))
        ' A set validated before the value's type is known.
        Dim byrefs As Integer
        ' Kind 34 is validated with no argument types at all; the value to write is supplied only
        ' at invoke.
        Dim level As NetMemberImpl = Validate(User("InvokeProbeChild"), "Level", 34, {})
        Invoke(level, Nothing, 34, {Box(6)}, byrefs)
        Assert.Equal(6, InvokeProbe.Level)
    End Sub

    <Fact>
    Public Sub ExtensionMethodsAreFoundThroughImports()
        bridge_.Context.AddImport("System.Linq")
        Dim listtype As NetTypeImpl = bridge_.Resolve("System.Collections.Generic.List`1[System.Int32]")
        Dim list As NetBoxImpl = Box(New List(Of Integer) From {2, 3})
        ' Sum and ElementAt exist only as System.Linq extensions, found because of the import
        ' above.
        Assert.Equal(5, Run(listtype, list, "Sum", 0))
        Assert.Equal(3, Run(listtype, list, "ElementAt", 0, Box(1)))

        Dim hint As Integer
        Dim ex As NetBoxImpl = Nothing
        Assert.Equal(5, listtype.InvokeMember(list, bridge_.Context, "Sum", 0, Nothing, Nothing, hint, ex).GetValueRaw())
        ' The test expects hint to read Integer.MaxValue after the late-bound extension call.
        Assert.Equal(Integer.MaxValue, hint)

        ' Kind &H6000 wants a method whose first parameter is required: First(source) has none.
        Dim latebound As Boolean
        ' The name First is validated with no argument types and no target; the result carries the
        ' name First.
        Assert.Equal("First", listtype.Validate(bridge_.Context, "First", &H6000, Nothing, Nothing, Nothing, latebound).Name())

        ' Arguments converted for the overload with as many parameters, past one with fewer.
        bridge_.Context.AddImport("ProbeExtensions")
        Dim probe As NetTypeImpl = User("InvokeProbe")
        ' Both Doubles must be converted to Integer to match the three-parameter Scaled.
        Assert.Equal(32, Run(probe, Box(New InvokeProbe(10)), "Scaled", 0, Box(3.0), Box(2.0)))
    End Sub

    <Fact>
    Public Sub LateBoundCallsReturnTheirErrorsInEx()
        bridge_.Context.AddImport("System.Text")
        Dim sbtype As NetTypeImpl = bridge_.Resolve("StringBuilder")
        Dim sb As NetBoxImpl = Box(New System.Text.StringBuilder("ab"))
        Dim hint As Integer
        Dim ex As NetBoxImpl = Nothing
        sbtype.InvokeMember(sb, bridge_.Context, "Append", 0, {Box("c")}, Nothing, hint, ex)
        ' The test expects hint to read 1 after this late-bound Append.
        Assert.Equal(1, hint)
        sbtype.InvokeMember(sb, bridge_.Context, "Append", 0, {Box(1)}, Nothing, hint, ex)
        Assert.Null(ex)
        ' A compound assignment (Length -= 1) reads, applies the operator and writes back.
        sbtype.InvokeMember(sb, bridge_.Context, "Length", 4, {Box(1)}, Nothing, 0, ex)
        Assert.Equal("abc", sb.ToString())

        ' A wrong argument count and a member that doesn't exist.
        Assert.Null(sbtype.InvokeMember(sb, bridge_.Context, "Insert", 0, {Box(0)}, Nothing, 0, ex))
        Assert.IsType(Of MissingMethodException)(ex.GetValueRaw())
        ' Clears ex so the next assertion checks only the error of the following call.
        ex = Nothing
        Assert.Null(sbtype.InvokeMember(sb, bridge_.Context, "NoSuchMember", 0, Nothing, Nothing, 0, ex))
        Assert.IsType(Of MissingMethodException)(ex.GetValueRaw())

        ' An indexed compound assignment: list(0) += 5, the value last.
        Dim listtype As NetTypeImpl = bridge_.Resolve("System.Collections.Generic.List`1[System.Int32]")
        Dim list As New List(Of Integer) From {2, 3}
        ex = Nothing
        ' Kind 3 on Item reads list(0) = 2, adds 5 and writes 7 back; the index comes first and
        ' the operand last.
        listtype.InvokeMember(Box(list), bridge_.Context, "Item", 3, {Box(0), Box(5)}, Nothing, 0, ex)
        Assert.Null(ex)
        Assert.Equal({7, 3}, list)
    End Sub

    <Fact>
    Public Sub NetOperatorsAreValidatedAndInvoked()
        Dim datetype As NetTypeImpl = bridge_.Resolve("System.DateTime")
        Dim spantype As NetTypeImpl = bridge_.Resolve("System.TimeSpan")
        Dim byrefs As Integer
        Dim minus As NetMemberImpl = datetype.ValidateDyadicOp(NetDyadicOp.Sub, spantype, spantype.VT())
        ' DateTime minus TimeSpan binds to the operator declared on DateTime. 31 January less one
        ' day is 30 January.
        Assert.Equal(#1/30/2020#, Invoke(minus, Nothing, 32, {Box(#1/31/2020#), Box(TimeSpan.FromDays(1))}, byrefs))

        Dim dectype As NetTypeImpl = bridge_.Resolve("System.Decimal")
        Dim plus As NetMemberImpl = dectype.ValidateDyadicOp(NetDyadicOp.Add, dectype, dectype.VT())
        Assert.Equal(3.75D, Invoke(plus, Nothing, 32, {Box(1.5D), Box(2.25D)}, byrefs))
        Dim modulus As NetMemberImpl = dectype.ValidateDyadicOp(NetDyadicOp.Mod, dectype, dectype.VT())
        ' The Decimal remainder of 5.5 by 2 is 1.5.
        Assert.Equal(1.5D, Invoke(modulus, Nothing, 32, {Box(5.5D), Box(2D)}, byrefs))

        Dim probe As NetTypeImpl = User("InvokeProbe")
        Dim sum As Object = Invoke(probe.ValidateDyadicOp(NetDyadicOp.Add, probe, probe.VT()), Nothing, 32, {Box(New InvokeProbe(5)), Box(New InvokeProbe(7))}, byrefs)
        Assert.Equal(12, DirectCast(sum, InvokeProbe).Cents)
        Dim negated As Object = Invoke(probe.ValidateMonadicOp(NetMonadicOp.Neg), Nothing, 32, {Box(New InvokeProbe(5))}, byrefs)
        Assert.Equal(-5, DirectCast(negated, InvokeProbe).Cents)
        ' Operators stay out of reach by name.
        Assert.Throws(Of ArgumentException)(Function() Validate(probe, "op_Addition", 32, {Box(New InvokeProbe(1)), Box(New InvokeProbe(2))}))
    End Sub

    <Fact>
    Public Sub BoxOperatorsOfEachKind()
        Dim five As NetBoxImpl = Box(5)
        Assert.Equal(-5, five.ExecMonadicOp(NetMonadicOp.Neg).GetValueRaw())
        ' Div on two Integers gives the Double 2.5, while IDv on the next line truncates to 2.
        Assert.Equal(2.5, five.ExecDyadicOp(NetDyadicOp.Div, Box(2)).GetValueRaw())
        Assert.Equal(2, five.ExecDyadicOp(NetDyadicOp.IDv, Box(2)).GetValueRaw())
        Assert.True(five.ExecBooleanOp(NetDyadicOp.Gt, Box(2)))
        ' Add is not a comparison, so ExecBooleanOp rejects it with InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() five.ExecBooleanOp(NetDyadicOp.Add, Box(2)))
        ' ExecAssignOp changes the box's own value. 5 shifted left by 2 is 20, and concatenation
        ' then turns it into the string "20x".
        five.ExecAssignOp(NetAssignOp.Shl, Box(2))
        Assert.Equal(20, five.GetValueRaw())
        five.ExecAssignOp(NetAssignOp.Cat, Box("x"))
        Assert.Equal("20x", five.GetValueRaw())
    End Sub

    <Fact>
    Public Sub ProxyArrayTypesAreDeproxiedAndNamed()
        Dim name As String = "System.Collections.Generic.List`1[[$FendaLin(=123)[]]]"
        Dim listtype As NetTypeImpl = bridge_.Resolve(name)
        ' The type name is returned by Name() exactly as it was given to Resolve.
        Assert.Equal(name, listtype.Name())
        Dim list As New List(Of Object())
        Dim item As NetBoxImpl = Box(New Object() {1})
        Dim byrefs As Integer
        ' An Object array is accepted as an item of the resolved list type, and the list gains one
        ' entry.
        Invoke(Validate(listtype, "Add", 0, {item}), Box(list), 0, {item}, byrefs)
        Assert.Single(list)
    End Sub
End Class
