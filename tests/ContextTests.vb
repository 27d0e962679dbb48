Imports System.IO
Imports System.Reflection
Imports FendaLin.Basic
Imports Xunit

''' <summary>
''' Tests of NetContextImpl: assembly lists, imports and aliases, name resolution, parent contexts
''' and the NetNames listings, all run on TestLib and TestLib2.
''' </summary>
Public Class ContextTests
    ''' <summary>
    ''' The VT registered for the Integer alias; array VTs are built on it.
    ''' </summary>
    Private Const Int32VT As Integer = &H100008

    ''' <summary>
    ''' tests\TestLib\bin\Debug\net48\TestLib.dll: outside the test run's directory, which is
    ''' shadow-copied and the current directory.
    ''' </summary>
    Private Shared Function LibPath(ByVal name As String) As String
        ' The trailing slash is trimmed so that GetDirectoryName gives the configuration folder:
        ' from tests\bin\Release\net48\ the library comes from
        ' tests\TestLib\bin\Release\net48\TestLib.dll.
        Dim bindir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        Return Path.GetFullPath(Path.Combine(TestsDir(), name, "bin", Path.GetFileName(Path.GetDirectoryName(bindir)), "net48", name & ".dll"))
    End Function

    Private Shared Function TestsDir() As String
        ' Three levels up from the net48 output folder, past the configuration folder and bin, is
        ' the tests folder.
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
    End Function

    ''' <summary>A bridge with the VB aliases Integer and String and TestLib as a user assembly.</summary>
    Private Shared Function UserBridge() As Bridge
        Dim bridge As New Bridge
        Dim factoryimpl As NetFactoryImpl = bridge.Factory.FactoryImpl
        bridge.Callback.RegisterType(factoryimpl.CreateAliasNetType("System.Int32", "Integer", Int32VT))
        bridge.Callback.RegisterType(factoryimpl.CreateAliasNetType("System.String", "String", &H200000))
        ' The first add of TestLib succeeds; adding the same assembly again gives False, as
        ' AddAssemblyFillsAndClearsTheSystemUserAndDynamicLists shows.
        Assert.True(bridge.Context.AddAssembly(0, 1, factoryimpl.LoadAssemblyFile(LibPath("TestLib"))))
        Return bridge
    End Function

    Private Shared Function Matches(ByVal context As NetContextImpl, ByVal name As String) As Integer
        Dim count As Integer
        ' Only the match count is kept, and the resolved type is dropped, so 2 means an ambiguous
        ' name and 0 means no match.
        context.ResolveNetTypeImpl(name, count)
        Return count
    End Function

    Private Shared Function Lines(ByVal text As String) As String()
        ' Both line ends are split and empty entries are dropped, so a trailing line end adds no
        ' blank element.
        Return text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub UserAssemblyAndImportResolveATypeAndListItsMembers()
        Dim bridge As Bridge = UserBridge()
        bridge.Context.AddImport("TestLib")
        Assert.Equal("TestLib.Widget", bridge.Resolve("Widget").Name())
        ' Operation 3 with &H1000 lists the type's members, one per line, each with a kind letter
        ' after its name.
        Dim members() As String = Lines(bridge.Context.NetNames(3 Or &H1000, "Widget"))
        Assert.Contains("AppendPart A", members)
        Assert.Contains("Size B", members)
    End Sub

    <Fact>
    Public Sub AssembliesLoadByNameAndPathAndNameThemselves()
        Dim factoryimpl As NetFactoryImpl = New Bridge().Factory.FactoryImpl
        ' A file name such as "system.dll" or a full display name both load an assembly; an
        ' unknown name or a missing file gives Nothing instead of throwing.
        Assert.Same(GetType(Text.RegularExpressions.Regex).Assembly, factoryimpl.LoadAssembly("system.dll").GetValueRaw())
        Assert.Same(GetType(Xml.XmlDocument).Assembly, factoryimpl.LoadAssembly(GetType(Xml.XmlDocument).Assembly.FullName).GetValueRaw())
        Assert.Null(factoryimpl.LoadAssembly("No.Such.Assembly"))
        Dim nofile As String = Path.Combine(TestsDir(), "no.dll")
        Assert.Null(factoryimpl.LoadAssemblyFile(nofile))

        Dim lib1 As String = LibPath("TestLib")
        ' A path under the base folder comes back relative to it; a base of "tests" plus "Lib" is
        ' only a string prefix of the path, so the full path comes back instead.
        Assert.Equal(lib1.Substring(TestsDir().Length + 1), factoryimpl.GetAssemblyName(lib1, TestsDir()))
        Assert.Equal(lib1, factoryimpl.GetAssemblyName(lib1, TestsDir() & "Lib"))
        ' With no base folder the display name is given; a system assembly gives its full name
        ' even under a base folder, and a missing file gives text starting with "Error=".
        Assert.Equal("TestLib, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null", factoryimpl.GetAssemblyName(lib1, Nothing))
        Assert.Equal(GetType(Uri).Assembly.FullName, factoryimpl.GetAssemblyName(GetType(Uri).Assembly.Location, TestsDir()))
        Assert.StartsWith("Error=", factoryimpl.GetAssemblyName(nofile, TestsDir()))
    End Sub

    <Fact>
    Public Sub AddAssemblyFillsAndClearsTheSystemUserAndDynamicLists()
        Dim bridge As Bridge = UserBridge()
        Dim context As NetContextImpl = bridge.Context
        Dim lib1 As NetBoxImpl = bridge.Factory.FactoryImpl.LoadAssemblyFile(LibPath("TestLib"))
        Dim lib2 As NetBoxImpl = bridge.Factory.FactoryImpl.LoadAssemblyFile(LibPath("TestLib2"))
        Dim name1 As String = DirectCast(lib1.GetValueRaw(), Assembly).FullName
        ' Re-adding TestLib, adding a system assembly, and adding a missing name all give False;
        ' the missing name is still kept, and it shows later as "!Missing.Lib".
        Assert.False(context.AddAssembly(0, 1, lib1))
        Assert.False(context.AddAssembly(0, 1, bridge.Factory.FactoryImpl.LoadAssembly("system.dll")))
        Assert.False(context.AddAssembly(0, 1, bridge.Box("Missing.Lib")))
        ' ResolveAssembly has the shape of an AppDomain AssemblyResolve handler and finds a user
        ' assembly by its full name.
        Assert.Same(lib1.GetValueRaw(), context.ResolveAssembly(Nothing, New ResolveEventArgs(name1)))

        ' The dynamic tail, never offered to the resolver, is dropped as a whole.
        context.AddAssembly(0, 2, bridge.Box("Dynamic.Lib"))
        context.AddAssembly(0, 2, lib2)
        ' Twin is defined in both libraries, so it now has two matches, yet the resolver doesn't
        ' offer lib2, which is only on the dynamic list.
        Assert.Equal(2, Matches(context, "TestLib.Twin"))
        Assert.Null(context.ResolveAssembly(Nothing, New ResolveEventArgs(DirectCast(lib2.GetValueRaw(), Assembly).FullName)))
        Assert.Contains("!Dynamic.Lib", Lines(context.NetNames(9, "")))
        ' Nothing as the assembly drops the whole dynamic list, so Twin falls back to one match
        ' and only the user list's missing name is still marked "!".
        context.AddAssembly(0, 2, Nothing)
        Assert.Equal(1, Matches(context, "TestLib.Twin"))
        Assert.Equal({"!Missing.Lib"}, Lines(context.NetNames(9, "")).Where(Function(line) line.StartsWith("!")))

        ' The type holding a member, looked up with the imports given, is lost with its assembly.
        Dim create As String = ":Create" & vbCrLf & "TestLib.Widget"
        ' Operation 5 turns a type name into its display form with a kind letter; here the member
        ' line ":Create" leads the name.
        Assert.Equal("TestLib.Widget H", context.NetNames(5, create))
        ' Nothing on the user list clears it: TestLib's types stop resolving, the name lookup
        ' gives "", and the resolver no longer finds TestLib.
        Assert.True(context.AddAssembly(0, 1, Nothing))
        Assert.Equal(0, Matches(context, "TestLib.Twin"))
        Assert.Equal("", context.NetNames(5, create))
        Assert.Null(context.ResolveAssembly(Nothing, New ResolveEventArgs(name1)))

        ' The system list is trimmed back to what AddSystemAssemblies left, plus Sys=1 additions.
        context.AddAssembly(1, 0, lib1)
        ' lib1 went in with Sys=1 and lib2 with Sys=0, so the trim below keeps lib1 and drops
        ' lib2, while StringBuilder still resolves.
        context.AddAssembly(0, 0, lib2)
        Assert.Equal(2, Matches(context, "TestLib.Twin"))
        context.AddAssembly(0, 0, Nothing)
        Assert.Equal(1, Matches(context, "TestLib.Twin"))
        Assert.Equal(1, Matches(context, "System.Text.StringBuilder"))
    End Sub

    <Fact>
    Public Sub ImportsPrefixNamesAndAliasesNameNamespaces()
        Dim bridge As Bridge = UserBridge()
        Dim context As NetContextImpl = bridge.Context
        ' Before the import the short name has no match; afterwards matching ignores case, so
        ' "widget" is found.
        Assert.Equal(0, Matches(context, "Widget"))
        context.AddImport("TestLib")
        context.AddImport("Col=System.Collections.Generic")
        Assert.Equal(1, Matches(context, "widget"))
        ' Operation 14 lists the imports in the order they were added, aliases written as
        ' Name=Namespace.
        Assert.Equal({"Imports TestLib", "Imports Col=System.Collections.Generic"}, Lines(context.NetNames(14, "")))
        ' An alias is no import prefix; names the bridge writes use it, and read it back.
        Assert.Equal(0, Matches(context, "List`1"))
        ' An alias is matched only as a whole first segment and ignoring case: "col.List`1"
        ' resolves, while "List`1" and "Collection.List`1" don't.
        Assert.Equal(1, Matches(context, "col.List`1"))
        Assert.Equal(0, Matches(context, "Collection.List`1"))
        ' The full name and the aliased name both come back written with the alias, so the name
        ' the bridge writes reads back to the same type.
        Assert.Equal("Col.List(Of Integer) H", context.NetNames(5, "System.Collections.Generic.List(Of Integer)"))
        Assert.Equal("Col.List(Of Integer) H", context.NetNames(5, "Col.List(Of Integer)"))
        Assert.Equal("Integer G", context.NetNames(5, "Integer"))
        ' An alias for a type that doesn't exist gives Nothing instead of an alias type.
        Assert.Null(bridge.Factory.FactoryImpl.CreateAliasNetType("No.Such", "Nothing", 0))

        ' An import that names a type shortens the names under it, not one that only begins with it.
        context.AddImport("System")
        context.AddImport("System.Console")
        ' "System.ConsoleColor" is shortened by the System import; "System.Console" is only a
        ' string prefix of it and doesn't apply.
        Assert.Equal("ConsoleColor F", context.NetNames(5, "System.ConsoleColor"))

        ' An empty import clears all imports, so Widget stops resolving and the listing is empty.
        context.AddImport("")
        Assert.Equal(0, Matches(context, "Widget"))
        Assert.Equal("", context.NetNames(14, ""))
    End Sub

    <Fact>
    Public Sub AmbiguousNamesGiveTwoMatchesAndNoType()
        Dim bridge As Bridge = UserBridge()
        Dim context As NetContextImpl = bridge.Context
        context.AddImport("TestLib")
        Assert.Equal(1, Matches(context, "Twin"))
        context.AddAssembly(0, 1, bridge.Factory.FactoryImpl.LoadAssemblyFile(LibPath("TestLib2")))
        Dim count As Integer
        ' With both libraries present, "Twin" gives no type and a count of 2, so callers can tell
        ' an ambiguous name from an unknown one.
        Assert.Null(context.ResolveNetTypeImpl("Twin", count))
        Assert.Equal(2, count)
        ' The member after the colon narrows the candidates: Create keeps only Widget, AppendPart
        ' matches none, and ReferenceEquals, found on both Twins, leaves the name ambiguous.
        Assert.Equal(2, Matches(context, "Twin:ReferenceEquals"))
        Assert.Equal("TestLib.Widget", context.ResolveNetTypeImpl("Widget:Create", count).Name())
        Assert.Equal(0, Matches(context, "Widget:AppendPart"))
    End Sub

    <Fact>
    Public Sub NestedArrayAndGenericNamesResolve()
        Dim bridge As Bridge = UserBridge()
        Dim context As NetContextImpl = bridge.Context
        context.AddImport("TestLib")
        context.AddImport("System.Collections.Generic")
        ' Dotted nested names resolve to the CLR "+" form, and array suffixes keep the rank
        ' written in the name.
        Assert.Equal("TestLib.Widget+Inner+Leaf", bridge.Resolve("Widget.Inner.Leaf").Name())
        Assert.Equal("TestLib.Widget[,]", bridge.Resolve("Widget[,]").Name())
        Dim ints As NetTypeImpl = bridge.Resolve("System.Int32[]")
        ' A rank-1 array's VT is Int32VT with &H10000000 added; the array has no alias of its own,
        ' and its VB name is "Integer()".
        Assert.Equal(Int32VT Or &H10000000, ints.VT())
        Assert.Null(ints.VBAlias())
        Assert.Equal("Integer()", ints.VBName())

        ' Script types in generic arguments become proxy types; their VTs name them.
        Dim dict As NetTypeImpl = bridge.Resolve("Dictionary`2[[$FendaLin(a=1048584)],[$FendaLin(b=2097152)]]")
        ' A proxy's VT picks the VB type: 1048584 is &H100008 and 2097152 is &H200000, the VTs
        ' registered for Integer and String.
        Assert.Equal("System.Collections.Generic.Dictionary(Of Integer, String)", dict.VBName())
        Dim list As NetTypeImpl = bridge.Resolve("List`1[[$FendaLin(a=1048584)[]]]")
        ' The script name "a" is replaced by the VB name that its VT gives, while the runtime type
        ' behind the lookup name is a List of Object arrays.
        Assert.Equal("System.Collections.Generic.List`1[[$FendaLin(Integer=1048584)[]]]", list.Name())
        Assert.Equal("System.Collections.Generic.List(Of Integer())", list.VBName())
        Assert.EndsWith(";" & GetType(List(Of Object())).AssemblyQualifiedName, list.LookupName())
        ' The editor's names carry a proxy's script name.
        Assert.Equal("Value As Foo", context.NetNames(4 Or &H101000, "TestLib.Holder`1[[$FendaLin(Foo=8)]]|Value").TrimEnd())
    End Sub

    <Fact>
    Public Sub ChildrenSeeTheirParentAndLoseCachedNamesWithIt()
        Dim bridge As Bridge = UserBridge()
        Dim parent As NetContextImpl = bridge.Context
        parent.AddImport("TestLib")
        ' A new context starts with no parent and sees only its own imports.
        Dim child As NetContextImpl = bridge.Factory.FactoryImpl.CreateNetContextImpl("Child")
        child.AddImport("System.Text")
        Assert.Equal(0, Matches(child, "Widget"))
        child.AttachParent(parent)
        Assert.Equal(0, Matches(child, "Widget"))
        ' Attaching a parent isn't enough; the "*" import is what brings the parent's imports in,
        ' and the child still doesn't pass its own imports up.
        child.AddImport("*")
        Assert.Equal(1, Matches(child, "Widget"))
        Assert.Equal(1, Matches(child, "StringBuilder"))
        Assert.Equal(0, Matches(parent, "StringBuilder"))
        ' The child lists its own imports first and the parent's after them.
        Assert.Equal({"Imports System.Text", "Imports TestLib"}, Lines(child.NetNames(14, "")))

        ' Clearing the parent's imports also takes Widget away from the child, and re-adding them
        ' brings it back.
        parent.AddImport("")
        Assert.Equal(0, Matches(child, "Widget"))
        parent.AddImport("TestLib")
        Assert.Equal(1, Matches(child, "Widget"))
        ' After detaching, the cached name still resolves until ClearCaches drops it.
        child.AttachParent(Nothing)
        Assert.Equal(1, Matches(child, "Widget"))
        child.ClearCaches()
        Assert.Equal(0, Matches(child, "Widget"))
    End Sub

    <Fact>
    Public Sub NamespaceAndTypeListings()
        Dim context As NetContextImpl = UserBridge().Context
        ' Operation 1 with no namespace lists namespaces with the letter O; with a namespace it
        ' lists the types in declaration order, each with a kind letter.
        Assert.Contains("TestLib O", Lines(context.NetNames(1, "")))
        Assert.Equal({"Widget H", "IShape K", "Color F", "Holder(Of T) H", "WidgetExtensions H", "Twin H"}, Lines(context.NetNames(1, "TestLib")))
        ' &H4000 gives bare names without their kind letters.
        Assert.Contains("TestLib", Lines(context.NetNames(1 Or &H4000, "")))
        ' Filter flags narrow the listing: &H100 leaves Widget, Holder and Twin, &HC00 leaves only
        ' IShape, and a trailing "*" matches a name prefix.
        Assert.Equal({"Widget H", "Holder(Of T) H", "Twin H"}, Lines(context.NetNames(2 Or &H100, "TestLib")))
        Assert.Equal({"IShape K"}, Lines(context.NetNames(2 Or &HC00, "TestLib")))
        Assert.Equal({"Holder(Of T) H"}, Lines(context.NetNames(2, "TestLib.Holder*")))
        ' Operation 15 leaves out abstract types.
        Dim creatable() As String = Lines(context.NetNames(15, "TestLib"))
        Assert.Contains("Widget H", creatable)
        Assert.DoesNotContain("IShape K", creatable)
    End Sub

    <Fact>
    Public Sub MemberListingsAndPrototypes()
        Dim context As NetContextImpl = UserBridge().Context
        context.AddImport("TestLib")
        context.AddImport("System.Text")
        ' &H10000 lists the shared members together with nested types, &H30000 only nested types,
        ' and &H40000 only events.
        Assert.Equal({"Create A", "Equals A", "ReferenceEquals A", "Inner H"}, Lines(context.NetNames(3 Or &H11000, "Widget")))
        Assert.Equal({"Inner H"}, Lines(context.NetNames(3 Or &H31000, "Widget")))
        Assert.Equal({"Changed D"}, Lines(context.NetNames(3 Or &H41000, "Widget")))
        ' Without the shared filter the listing also holds the extension method Twice, with the
        ' letter R.
        Assert.Contains("Twice R", Lines(context.NetNames(3 Or &H1000, "Widget")))
        Assert.Equal({"Red E", "Green E"}, Lines(context.NetNames(3 Or &H11000, "Color")))
        ' A "*" after the "|" matches member names by prefix, and the lines come in the order the
        ' members are found.
        Assert.Equal({"Append A", "AppendLine A", "AppendJoin A", "AppendFormat A"}, Lines(context.NetNames(4 Or &H1000, "StringBuilder|App*")))
        ' &H100000 switches from names to prototypes; &H111000 with no member gives the
        ' constructors.
        Assert.Contains("Append(ByVal value As String) As StringBuilder", Lines(context.NetNames(4 Or &H101000, "StringBuilder|Append")))
        Assert.Equal({"Twice(ByVal n As Integer) As Integer"}, Lines(context.NetNames(4 Or &H101000, "Widget|Twice")))
        Assert.Equal({"Widget()"}, Lines(context.NetNames(4 Or &H111000, "Widget")))
        ' Interfaces get Object's members; a trailing "*" keeps members that take arguments.
        Assert.Equal({"ToString() As String"}, Lines(context.NetNames(4 Or &H101000, "IShape|ToString")))
        ' GetHashCode takes no arguments, so the trailing "*" leaves nothing and the result is "".
        Assert.Equal("", context.NetNames(4 Or &H101000, "Widget|GetHashCode*"))
        Assert.Equal({"AppendPart(ByVal part As String) As Integer"}, Lines(context.NetNames(4 Or &H101000, "Widget|AppendPart*")))
    End Sub

    <Fact>
    Public Sub DescriptionsOfNamespacesTypesAndMembers()
        Dim context As NetContextImpl = UserBridge().Context
        context.AddImport("TestLib")
        ' Operation 10 gives key=value lines; a generic type is named without its arity and is
        ' shown with its type parameters.
        Assert.Equal({"symbol_kind=Namespace", "symbol_name=TestLib", "type_name=TestLib"}, Lines(context.NetNames(10, "TestLib")).Take(3))
        Assert.Equal({"symbol_kind=Type", "symbol_name=Holder", "type_name=TestLib.Holder(Of T)"}, Lines(context.NetNames(10, "Holder")).Take(3))
        ' The trailing "|" asks for the members too, as "*constructors=", "*members=" and
        ' "*events=" lines.
        Dim widget() As String = Lines(context.NetNames(10, "Widget|"))
        Assert.Equal({"symbol_kind=Class", "symbol_name=Widget", "type_name=TestLib.Widget"}, widget.Take(3))
        Assert.Contains("*constructors=Widget()", widget)
        Assert.Contains("*members=Shared Create() As Widget", widget)
        Assert.Contains("*events=Changed(ByVal sender As System.Object, ByVal e As System.EventArgs)", widget)
        ' Skipping the four header lines of the enum leaves its values, each typed by the enum's
        ' underlying type, Byte.
        Assert.Equal({"*members=Red As Byte", "*members=Green As Byte"}, Lines(context.NetNames(10, "Color|")).Skip(4))
        ' Operation 12 with &H100000 describes one method, with its prototype as the last line.
        Assert.Equal({"symbol_kind=Method", "symbol_name=AppendPart", "type_name=TestLib.Widget", "*members=AppendPart(ByVal part As String) As Integer"}, Lines(context.NetNames(12 Or &H100000, "Widget|AppendPart")))
    End Sub

    <Fact>
    Public Sub ReferenceListings()
        Dim context As NetContextImpl = UserBridge().Context
        Dim path As String = LibPath("TestLib")
        Dim system() As String = {GetType(Integer), GetType(Uri), GetType(Enumerable), GetType(Xml.XmlAttribute)}.Select(Function(t) t.Assembly.FullName).Distinct().ToArray()
        ' Operation 7 lists each distinct system assembly once, starting with the one that holds
        ' Int32.
        Assert.Equal(system, Lines(context.NetNames(7, "")))
        Assert.Equal(1, Matches(context, "System.Text.RegularExpressions.Regex"))
        ' The first system reference goes without saying; the user's are relative to AppDir.
        Dim references() As String = system.Skip(1).Select(Function(name) "'#Reference $#" & name).ToArray()
        ' Every system reference except the first becomes a "'#Reference $#" line; with a base
        ' folder, TestLib's reference follows as a relative "#" line.
        Assert.Equal(references, Lines(context.NetNames(9 Or &H200, "")))
        Assert.Equal(references.Concat({"'#Reference #" & path.Substring(TestsDir().Length + 1)}), Lines(context.NetNames(9, TestsDir())))
        ' &H1000 ends the listing with the user assembly's path given twice, joined by "|".
        Assert.Equal(path & "|" & path, Lines(context.NetNames(9 Or &H1000, "")).Last())
    End Sub

    <Fact>
    Public Sub DocSummariesComeFromTheXmlFileBesideTheAssembly()
        Dim bridge As Bridge = UserBridge()
        Dim context As NetContextImpl = bridge.Context
        context.AddImport("TestLib")
        Dim assemb As Assembly = DirectCast(bridge.Factory.FactoryImpl.LoadAssemblyFile(LibPath("TestLib")).GetValueRaw(), Assembly)
        ' The doc file is the assembly's path with the extension ".xml" instead.
        Assert.Equal(IO.Path.GetDirectoryName(LibPath("TestLib")) & "\TestLib.xml", context.GetDocFile(assemb))
        ' &H1000000 turns operation 5 into a summary lookup: a type name or a "Type|prototype" key
        ' gives that member's summary, extension methods included.
        Assert.Equal("A documented widget.", context.NetNames(5 Or &H1000000, "Widget"))
        Assert.Equal("Appends a part and gives the new count.", context.NetNames(5 Or &H1000000, "Widget|AppendPart(ByVal part As String) As Integer"))
        Assert.Equal("Gives twice n.", context.NetNames(5 Or &H1000000, "WidgetExtensions|Twice(ByVal n As Integer) As Integer"))
        Assert.Equal("The size in parts.", context.NetNames(5 Or &H1000000, "Widget|Size As Integer"))
        Assert.Equal("A part of a widget.", context.NetNames(5 Or &H1000000, "Widget.Inner"))
        Assert.Equal("One of two.", context.NetNames(5 Or &H1000000, "Twin"))
        ' An assembly without a doc file has no summaries.
        context.AddAssembly(0, 1, Nothing)
        context.AddAssembly(0, 1, bridge.Factory.FactoryImpl.LoadAssemblyFile(LibPath("TestLib2")))
        Assert.Null(context.NetNames(5 Or &H1000000, "Twin"))
    End Sub
End Class
