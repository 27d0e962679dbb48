' Answers name and type queries for one lookup context by reflecting over two reference lists and
' a set of import prefixes. Index 0 holds the system references and index 1 the user references,
' which can end in a dynamic tail. Every lookup scans list 0, then list 1, then the parent set by
' AttachParent, and it stops with _AmbiguousType when two different types match. NetNames is the
' text entry point: it decodes the low five flag bits into an operation, rewrites script type
' names with AdjustToNetTypeName_, and fills a case-insensitive dictionary through BuildNetNames
' up the parent chain. Results are kept in per-context caches, so AddAssembly and AddImport call
' ClearCaches, which reaches the factory and every descendant context.
Imports System.Reflection

Namespace FendaLin.Basic

''' <summary>
''' Inheriting MarshalByRefObject lets an instance be used by reference across application-domain
''' boundaries, and the fixed Guid gives the class a stable COM identity.
''' </summary>
<Runtime.InteropServices.Guid("876B6B47-D19D-1110-90D8-EBE5403FFF72")>
Public Class NetContextImpl

    Inherits MarshalByRefObject

    ''' <summary>
    ''' The factory filters allowed types and members, renders adjusted type names, resolves
    ''' overloads and proxy types, and has its own caches, which ClearCaches also clears.
    ''' </summary>
    Private factoryimpl_ As NetFactoryImpl
    Private name_ As String
    ''' <summary>
    ''' Set only by AttachParent. Lookups that find nothing here fall through to it, and the parent
    ''' lists this context in its childcontextimpls_ so that its cache clears reach this context.
    ''' </summary>
    Private parentcontextimpl_ As NetContextImpl
    ''' <summary>
    ''' Filled by AttachParent on the child's side. ClearCache and ClearImportsDefsCache recurse
    ''' through this list.
    ''' </summary>
    Private childcontextimpls_ As New List(Of NetContextImpl)()
    ''' <summary>
    ''' Slot 0 holds the system references and slot 1 the user references. Each scan visits slot 0
    ''' first, so an earlier entry wins ties. An entry may carry only a reference string and no
    ''' loaded assembly, and lookups skip such entries.
    ''' </summary>
    Private references_() As List(Of Reference) = {New List(Of Reference)(), New List(Of Reference)()}
    ''' <summary>
    ''' Count of leading entries in list 0 that a system clear keeps. AddSystemAssemblies sets it to
    ''' the list's length, a Sys=1 add raises it, and a Sys=1 clear zeroes it.
    ''' </summary>
    Private syscount_ As Integer
    ''' <summary>
    ''' Index in list 1 where the dynamic tail starts, or Integer.MaxValue when there is none.
    ''' ResolveAssembly and AnyPathBasedAssemblies look only below this index, and a User=2 clear
    ''' cuts list 1 back to it.
    ''' </summary>
    Private firstdyn_ As Integer = Integer.MaxValue
    ''' <summary>
    ''' Holds only this context's own prefixes. AllImportDefs merges them with each ancestor's.
    ''' </summary>
    Private importdefs_ As New ImportDefs("", False)
    ''' <summary>
    ''' Slot 0 caches the merged imports without defaults and slot 1 the merged imports with
    ''' AddDefault applied. Nothing means the slot is rebuilt on its next use.
    ''' </summary>
    Private allimportdefscache_(1) As ImportDefs
    ''' <summary>
    ''' Name-keyed caches may store Nothing or _AmbiguousType as the value, so a failed or ambiguous
    ''' lookup is not repeated until a cache clear.
    ''' </summary>
    Private findtypecache_ As New Dictionary(Of String, Type)
    Private findmembercache_ As New Dictionary(Of String, Type)
    Private findextendcache_ As New Dictionary(Of String, Type())
    ''' <summary>
    ''' The import list that globalfindmembercache_ was filled under, with each prefix followed by
    ''' "|". A different list empties that cache.
    ''' </summary>
    Private globalimports_ As String
    Private globalfindmembercache_ As New Dictionary(Of String, Type)
    ''' <summary>
    ''' Holds one filtered exported-type array per assembly, filled by GetAllowedTypes.
    ''' </summary>
    Private allowedtypecache_ As New Dictionary(Of Reflection.Assembly, Type())
    ''' <summary>
    ''' Only one parsed documentation file is kept at a time: a lookup for another assembly replaces
    ''' this pair once its file loads.
    ''' </summary>
    Private docassembcache_ As Reflection.Assembly
    Private docxdoccache_ As System.Xml.XmlDocument
    ''' <summary>
    ''' FindTypeOrSubType resolves _Debug and _TypeProxy names through thisassembly_ when the search
    ''' is made against this core library.
    ''' </summary>
    Private Shared mscorlibassembly_ As Reflection.Assembly = GetType(Integer).Assembly
    Private Shared thisassembly_ As Reflection.Assembly = GetType(_Debug).Assembly

    ''' <summary>
    ''' A new context starts with empty reference lists, no imports and no parent.
    ''' </summary>
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal name As String)
        Me.factoryimpl_ = factoryimpl
        Me.name_ = name
    End Sub

    ''' <summary>
    ''' Children fall through to this context for lookups, so their cached results may depend on
    ''' this context's references and must be dropped with ours. The documentation cache is left
    ''' as it is.
    ''' </summary>
    Private Sub ClearCache()
        Me.findtypecache_.Clear()
        Me.findmembercache_.Clear()
        Me.globalfindmembercache_.Clear()
        Me.findextendcache_.Clear()
        Me.allowedtypecache_.Clear()
        Me.allimportdefscache_(0) = Nothing
        Me.allimportdefscache_(1) = Nothing
        For Each contextimpl As NetContextImpl In Me.childcontextimpls_
            contextimpl.ClearCache()
        Next
    End Sub

    ''' <summary>
    ''' Drops only the two merged-import slots, here and in every descendant, because each
    ''' descendant's merged imports end with this context's prefixes (see BuildImportDefs).
    ''' </summary>
    Private Sub ClearImportsDefsCache()
        Me.allimportdefscache_(0) = Nothing
        Me.allimportdefscache_(1) = Nothing
        For Each contextimpl As NetContextImpl In Me.childcontextimpls_
            contextimpl.ClearImportsDefsCache()
        Next
    End Sub

    Friend Function GetFactoryImpl() As NetFactoryImpl
        Return Me.factoryimpl_
    End Function

    Private Shared Function FindComma(ByVal s As String, ByVal i As Integer) As Integer
        Dim level As Integer
        While i < Len(s)
            Select Case s.Chars(i - 1)
                Case ","c
                    If level = 0 Then
                        Return i
                    End If
                Case "("c
                    level += 1
                Case ")"c
                    level -= 1
                    If level < 0 Then
                        Return 0
                    End If
            End Select
            i += 1
        End While
        Return 0
    End Function

    ''' <summary>
    ''' For a COM-imported type, returns the first implemented interface that carries a
    ''' CoClassAttribute, or Nothing. The interface itself is returned, not the class the attribute
    ''' names. BuildNetNames then lists the type under that interface's adjusted name.
    ''' </summary>
    Friend Shared Function GetCoClass(ByVal type As Type) As Type
        If type.IsImport Then
            For Each face As Type In type.GetInterfaces()
                If NetContextImpl.GetCoClassImplementation(face) IsNot Nothing Then
                    Return face
                End If
            Next face
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads only an attribute declared on the type itself (inherit False) and returns the class it
    ''' names, or Nothing when the attribute is absent.
    ''' </summary>
    Friend Shared Function GetCoClassImplementation(ByVal type As Type) As Type
        Dim attributes As Object() = type.GetCustomAttributes(GetType(Runtime.InteropServices.CoClassAttribute), False)
        If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
            Return DirectCast(attributes(0), Runtime.InteropServices.CoClassAttribute).CoClass
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the merged imports without defaults as the prefixes tried in each assembly.
    ''' </summary>
    Friend Function GetExtensionMethod(ByVal type As Type, ByVal name As String, ByVal pts As Type(), ByVal InvokeKind As Short) As Reflection.MethodInfo
        Return Me.GetExtensionMethod(type, Me.AllImportDefs(False).Imps, name, pts, InvokeKind)
    End Function

    ''' <summary>
    ''' Returns the first extension method, in reference order, that the factory's own overload
    ''' resolution picks for a call on type with argument types pts. Each candidate from
    ''' GetExtensionMethods is resolved again through FindMember_ on its declaring type, with its
    ''' receiver parameter type put in front of pts. The candidate is accepted only when that
    ''' resolution returns the same method. Lists 0 and 1 of this context are searched before the
    ''' parent.
    ''' </summary>
    Friend Function GetExtensionMethod(ByVal type As Type, ByVal importprefixs As List(Of String), ByVal name As String, ByVal pts As Type(), ByVal InvokeKind As Short) As Reflection.MethodInfo
        For i As Integer = 0 To 1
            For Each entry As Reference In Me.references_(i)
                Dim assemb As Reflection.Assembly = entry.assemb
                If assemb IsNot Nothing Then
                    For Each importprefix As String In importprefixs
                        Dim methods As Reflection.MethodInfo() = Me.GetExtensionMethods(assemb, type, importprefix, name)
                        If methods IsNot Nothing Then
                            For Each mi As Reflection.MethodInfo In methods
                                ' types has one slot more than pts. Slot 0 takes the receiver
                                ' parameter's type and slots 1 to n copy pts; for example, pts =
                                ' {String} gives types = {receiver type, String}.
                                Dim types As Type() = New Type(pts.Length) {}
                                types(0) = mi.GetParameters()(0).ParameterType
                                For n As Integer = 1 To UBound(types)
                                    types(n) = pts(n - 1)
                                Next

                                ' Public, shared, case-insensitive binding with optional-parameter
                                ' binding, since an extension method is resolved here as an
                                ' ordinary shared call.
                                Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.OptionalParamBinding
                                Dim declaringtype As Type = mi.DeclaringType

                                Dim minfo As Reflection.MemberInfo = Me.factoryimpl_.FindMember_(declaringtype, Nothing, flags, name, types, InvokeKind, True)
                                ' A closed generic candidate is compared by its generic
                                ' definition, so it matches only when minfo is that definition.
                                Dim mi2 As Reflection.MethodInfo = If(mi.IsGenericMethod AndAlso Not mi.IsGenericMethodDefinition, mi.GetGenericMethodDefinition(), mi)
                                If minfo Is mi2 Then
                                    Return mi
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next

        If Me.parentcontextimpl_ IsNot Nothing Then
            Return Me.parentcontextimpl_.GetExtensionMethod(type, importprefixs, name, pts, InvokeKind)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns mi, or mi closed over one type argument, when it carries ExtensionAttribute and its
    ''' first parameter accepts type; otherwise it returns Nothing. A generic definition qualifies
    ''' only with exactly one type parameter and a generic first parameter. It is closed over the
    ''' element type of an array or over the single argument of a one-argument generic type. For
    ''' example, a method over IEnumerable(Of T) checked against Integer() is closed as (Of Integer)
    ''' and then tested for assignability.
    ''' </summary>
    Private Shared Function GetExtensionMethod(ByVal mi As Reflection.MethodInfo, ByVal type As Type) As Reflection.MethodInfo
        Dim attributes As Object() = mi.GetCustomAttributes(GetType(Runtime.CompilerServices.ExtensionAttribute), False)
        If attributes Is Nothing OrElse attributes.Length = 0 Then
            Return Nothing
        End If

        Dim pis As Reflection.ParameterInfo() = Nothing
        ' GetParameters can throw when a parameter type fails to load. Such a method is treated as
        ' no extension rather than ending the scan.
        Try
            pis = mi.GetParameters()
        Catch
        End Try
        If pis Is Nothing OrElse pis.Length = 0 Then
            Return Nothing
        End If

        Dim parameterType As Type = pis(0).ParameterType
        If mi.IsGenericMethodDefinition AndAlso mi.GetGenericArguments().Length > 0 Then
            If mi.GetGenericArguments().Length > 1 OrElse Not parameterType.IsGenericType Then
                Return Nothing
            End If

            Dim elementtype As Type = Nothing
            If type.IsArray Then
                elementtype = type.GetElementType()
            ElseIf type.IsGenericType AndAlso type.GetGenericArguments().Length = 1 Then
                elementtype = type.GetGenericArguments()(0)
            Else
                Return Nothing
            End If

            ' MakeGenericMethod throws when the element type breaks the method's constraints, and
            ' that candidate is then rejected.
            Try
                mi = mi.MakeGenericMethod(New Type() {elementtype})
            Catch
                Return Nothing
            End Try
            parameterType = mi.GetParameters()(0).ParameterType
        End If

        ' The check uses NetTypeImpl's assignability test rather than Type.IsAssignableFrom
        ' directly.
        If Not NetTypeImpl.IsAssignableFrom(parameterType, type) Then
            Return Nothing
        End If

        Return mi
    End Function

    ''' <summary>
    ''' Gathers the applicable extension methods from the public shared methods of the modules that
    ''' GetExtensionModules finds for importprefix. A null or empty name accepts every method name;
    ''' otherwise names compare without regard to case. Returns Nothing instead of an empty array,
    ''' which callers test for.
    ''' </summary>
    Private Function GetExtensionMethods(ByVal assemb As Reflection.Assembly, ByVal type As Type, ByVal importprefix As String, ByVal name As String) As Reflection.MethodInfo()
        Dim modules As Type() = Me.GetExtensionModules(assemb, type, importprefix)
        If modules Is Nothing Then
            Return Nothing
        End If

        Dim list As New List(Of Reflection.MethodInfo)
        For Each t As Type In modules
            For Each mi As Reflection.MethodInfo In t.GetMethods(BindingFlags.Static Or BindingFlags.Public)
                If String.IsNullOrEmpty(name) OrElse String.Compare(name, mi.Name, True) = 0 Then
                    Dim mi2 As Reflection.MethodInfo = NetContextImpl.GetExtensionMethod(mi, type)
                    If mi2 IsNot Nothing Then
                        list.Add(mi2)
                    End If
                End If
            Next mi
        Next t

        Return If(list.Count = 0, Nothing, list.ToArray())
    End Function

    ''' <summary>
    ''' An assembly without an assembly-level ExtensionAttribute contributes nothing and is not
    ''' cached. When imp names a type in the assembly, only that type is tested. Otherwise each
    ''' allowed type whose full name agrees with imp is tested, compared as IsImportedModule does.
    ''' The result, Nothing included, is cached per assembly, receiver type and prefix.
    ''' </summary>
    Private Function GetExtensionModules(ByVal assemb As Reflection.Assembly, ByVal type As Type, ByVal imp As String) As Type()
        Dim attributes As Object() = assemb.GetCustomAttributes(GetType(Runtime.CompilerServices.ExtensionAttribute), False)
        If attributes Is Nothing OrElse attributes.Length = 0 Then
            Return Nothing
        End If

        ' The key joins the assembly's full name, the receiver's assembly-qualified name and the
        ' prefix with "|", so the same prefix checked for two receiver types gets two entries.
        Dim key As String = assemb.FullName & "|" & type.AssemblyQualifiedName & "|" & imp
        Dim value As Type() = Nothing
        If Me.findextendcache_.TryGetValue(key, value) Then
            Return value
        End If

        Dim list As New List(Of Type)()
        Dim t As Type = Nothing
        If Not String.IsNullOrEmpty(imp) Then
            t = assemb.GetType(imp)
        End If
        If t IsNot Nothing Then
            If NetContextImpl.IsExtensionModule(t, type) Then
                list.Add(t)
            End If
        Else
            Dim types As Type() = Me.GetAllowedTypes(assemb)
            For Each t In types
                If NetContextImpl.IsImportedModule(t, imp) AndAlso NetContextImpl.IsExtensionModule(t, type) Then
                    list.Add(t)
                End If
            Next
        End If
        value = If(list.Count = 0, Nothing, list.ToArray())
        ' The TryGetValue miss above means the key is absent, so Add cannot meet a duplicate.
        Me.findextendcache_.Add(key, value)
        Return value
    End Function

    ''' <summary>
    ''' Appends a dot to both names and compares them over the shorter length, ignoring case, so the
    ''' test holds in either direction. For example, prefix "System" gives "System.", which equals
    ''' the first 7 characters of "System.Linq.Enumerable.". An empty prefix becomes "." and so
    ''' matches no type whose name starts with a letter.
    ''' </summary>
    Private Shared Function IsImportedModule(ByVal t As Type, ByVal imp As String) As Boolean
        ' That namespace must be one that we are importing.
        Dim tns As String = t.FullName & "."
        imp &= "."

        Dim length As Integer = Len(tns)
        If Len(imp) < length Then
            length = Len(imp)
        End If

        Return StrComp(Left(tns, length), Left(imp, length), CompareMethod.Text) = 0
    End Function

    ''' <summary>
    ''' Only public, non-nested classes qualify, and only when at least one of their public shared
    ''' methods applies to type.
    ''' </summary>
    Private Shared Function IsExtensionModule(ByVal t As Type, ByVal type As Type) As Boolean
        If t.IsPublic AndAlso t.IsClass AndAlso Not t.IsNested Then
            For Each mi As Reflection.MethodInfo In t.GetMethods(BindingFlags.Static Or BindingFlags.Public)
                If NetContextImpl.GetExtensionMethod(mi, type) IsNot Nothing Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds lazily: a new ImportDefs gets this context's imports and then each ancestor's through
    ''' BuildImportDefs, and only slot 1 also gets AddDefault. The cached object is returned shared,
    ''' not copied, until a cache clear resets the slot.
    ''' </summary>
    Private Function AllImportDefs(ByVal AddDefault As Boolean) As ImportDefs
        Dim index As Integer = If(AddDefault, 1, 0)
        If Me.allimportdefscache_(index) Is Nothing Then
            Me.allimportdefscache_(index) = New ImportDefs("", False)
            Me.BuildImportDefs(Me.allimportdefscache_(index))
            If AddDefault Then
                Me.allimportdefscache_(index).AddDefault()
            End If
        End If
        Return Me.allimportdefscache_(index)
    End Function

    ''' <summary>
    ''' With useallimports False the only prefix is the empty string, so the name is looked up
    ''' exactly as written.
    ''' </summary>
    Private Function AllImportPrefixs(ByVal useallimports As Boolean) As List(Of String)
        If useallimports Then
            Return Me.AllImportDefs(True).Imps
        Else
            Return New List(Of String) From {""}
        End If
    End Function

    ''' <summary>
    ''' AssemblyResolve handler, attached by AddAssembly while a path-based reference exists.
    ''' Returns a referenced assembly outside the GAC whose full name equals the requested name
    ''' exactly. The dynamic tail of list 1 is not searched, and neither is the parent.
    ''' </summary>
    Public Function ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As Reflection.Assembly
        For i As Integer = 0 To 1

            Dim count As Integer = Me.references_(i).Count
            ' With firstdyn_ at Integer.MaxValue there is no tail and all of list 1 is scanned.
            ' With firstdyn_ = 3 and 5 entries, only indexes 0 to 2 are scanned.
            If i = 1 AndAlso Me.firstdyn_ < count Then
                count = Me.firstdyn_
            End If

            For idx As Integer = 0 To count - 1

                Dim assemb As Reflection.Assembly = Me.references_(i)(idx).assemb
                If assemb IsNot Nothing AndAlso Not assemb.GlobalAssemblyCache AndAlso assemb.FullName = args.Name Then
                    Return assemb
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends this context's imports before the parent's, so a nearer context's prefixes come
    ''' first in the merged list.
    ''' </summary>
    Private Sub BuildImportDefs(ByVal importdefs As ImportDefs)
        importdefs.Add(Me.importdefs_)
        If Me.parentcontextimpl_ IsNot Nothing Then
            Me.parentcontextimpl_.BuildImportDefs(importdefs)
        End If
    End Sub

    ''' <summary>
    ''' Adds each visible member of t to dict, as a name, or as a prototype when &amp;H100000 is
    ''' set. &amp;H800 binds static and instance members, otherwise &amp;H10000 binds static members
    ''' only, and otherwise instance members only. Members the factory rejects, nested types (unless
    ''' &amp;H10000 is set) and members marked EditorBrowsable Never are dropped. For COM objects
    ''' and interfaces, each public, visible inherited interface is walked recursively, and COM
    ''' event interfaces are skipped unless events are asked for.
    ''' </summary>
    Private Sub AddNetMembers(ByVal dict As Dictionary(Of String, String), ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal t As Type, ByVal extend As Boolean)
        Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
        If (flags And &H800) <> 0 Then
            bf = bf Or BindingFlags.Static Or BindingFlags.Instance
        ElseIf (flags And &H10000) <> 0 Then
            bf = bf Or BindingFlags.Static
        Else
            bf = bf Or BindingFlags.Instance
        End If
        ' Reflection over a COM object type's own members is skipped; only its interfaces are
        ' walked below.
        If Not t.IsCOMObject Then
            For Each mi As Reflection.MemberInfo In t.GetMembers(bf)
                Dim allowed As Boolean = Me.factoryimpl_.IsMemberAllowed(t, mi)
                If (flags And &H10000) = 0 AndAlso mi.MemberType = Reflection.MemberTypes.NestedType Then
                    allowed = False
                End If
                If allowed Then
                    Dim attributes As Object() = mi.GetCustomAttributes(GetType(System.ComponentModel.EditorBrowsableAttribute), True)
                    For Each at As System.ComponentModel.EditorBrowsableAttribute In attributes
                        If at.State = System.ComponentModel.EditorBrowsableState.Never Then
                            allowed = False
                            Exit For
                        End If
                    Next
                End If

                ' The equality keeps only events when &H40000 is set and only non-events when it
                ' is clear.
                If allowed AndAlso ((mi.MemberType = Reflection.MemberTypes.Event) = ((flags And &H40000) <> 0)) Then
                    If (flags And &H100000) <> 0 Then
                        Me.AddNetMemberPrototype(dict, importdefs, flags, "", mi, False, t, extend)
                    Else
                        Me.AddNetMemberName(dict, importdefs, flags, mi, t, extend)
                    End If
                End If
            Next mi
        End If

        If t.IsCOMObject OrElse t.IsInterface Then
            For Each obj As Type In t.GetInterfaces()
                If obj.IsPublic AndAlso obj.IsVisible AndAlso (((flags And &H40000) <> 0) OrElse (Not NetTypeImpl.IsComEventInterface(obj))) Then
                    Me.AddNetMembers(dict, importdefs, flags, obj, False)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds only the members named by prefix, taking the text after its first dot: "Button1.Click"
    ''' looks up "Click", and a prefix without a dot is used whole. &amp;H10000 selects static
    ''' members, otherwise instance members. Prototypes built here pass the full prefix, so event
    ''' handlers can be named after it.
    ''' </summary>
    Private Sub AddNetMembers(ByVal dict As Dictionary(Of String, String), ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal needparams As Boolean, ByVal t As Type, ByVal extend As Boolean)
        Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
        If (flags And &H10000) <> 0 Then
            bf = bf Or BindingFlags.Static
        Else
            bf = bf Or BindingFlags.Instance
        End If
        If Not t.IsCOMObject Then
            Dim s As String = prefix
            Dim l As Integer = InStr(s, ".")
            If l <> 0 Then
                s = Mid(s, l + 1)
            End If
            For Each m As Reflection.MemberInfo In t.GetMember(s, bf)
                If (m.MemberType = Reflection.MemberTypes.Event) = ((flags And &H40000) <> 0) Then
                    If (flags And &H100000) <> 0 Then
                        Me.AddNetMemberPrototype(dict, importdefs, flags, prefix, m, needparams, t, False)
                    Else
                        Me.AddNetMemberName(dict, importdefs, flags, m, t, extend)
                    End If
                End If
            Next m
        End If

        If t.IsCOMObject OrElse t.IsInterface Then
            For Each obj As Type In t.GetInterfaces()
                If obj.IsPublic AndAlso obj.IsVisible AndAlso (((flags And &H40000) <> 0) OrElse (Not NetTypeImpl.IsComEventInterface(obj))) Then
                    Me.AddNetMembers(dict, importdefs, flags, prefix, needparams, obj, extend)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' An enum type contributes only its fields. Unless &amp;H1000 is set, each name is qualified
    ''' as "&lt;adjusted type name&gt;.&lt;member name&gt; &lt;kind&gt;". A name already in dict
    ''' keeps its first entry.
    ''' </summary>
    Private Sub AddNetMemberName(ByVal dict As Dictionary(Of String, String), ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal m As Reflection.MemberInfo, ByVal t As Type, ByVal extend As Boolean)
        If t Is Nothing OrElse Not t.IsEnum OrElse m.MemberType = Reflection.MemberTypes.Field Then
            Dim name As String = Me.GetMemberName(m, flags, t, extend)
            If name IsNot Nothing Then
                If (flags And &H1000) = 0 Then
                    name = Me.factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, flags, True, True) & "." & name
                End If
                If Not dict.ContainsKey(name) Then
                    dict.Add(name, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the member's prototype and, when both bits of &amp;H300000 are set, prefixes
    ''' declaration words. Methods get Sub or Function by return type, events get Sub, properties
    ''' get ReadOnly, WriteOnly or plain Property by their accessors, and fields get nothing. Other
    ''' member kinds are dropped. An access word follows, and then Shared for static members when
    ''' &amp;H800 is set. For example, a static void method under &amp;H300000 Or &amp;H800 becomes
    ''' "Public Shared Sub Name(...)".
    ''' </summary>
    Private Sub AddNetMemberPrototype(ByVal dict As Dictionary(Of String, String), ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal m As Reflection.MemberInfo, ByVal needparams As Boolean, ByVal t As Type, ByVal extend As Boolean)
        Dim s As String = Me.GetPrototype(importdefs, flags, prefix, m, needparams, t, False, extend)

        If s IsNot Nothing AndAlso (flags And &H300000) = &H300000 Then
            Dim shared_ As Boolean = False
            Select Case m.MemberType
                Case Reflection.MemberTypes.Event
                    s = "Sub " & s

                Case Reflection.MemberTypes.Method
                    Dim smi As Reflection.MethodInfo = DirectCast(m, Reflection.MethodInfo)
                    shared_ = smi.IsStatic
                    If smi.ReturnType Is GetType(Void) Then
                        s = "Sub " & s
                    Else
                        s = "Function " & s
                    End If

                Case Reflection.MemberTypes.Field
                    Dim sfi As Reflection.FieldInfo = DirectCast(m, Reflection.FieldInfo)
                    shared_ = sfi.IsStatic

                Case Reflection.MemberTypes.Property
                    Dim spi As Reflection.PropertyInfo = DirectCast(m, Reflection.PropertyInfo)
                    shared_ = (spi.GetGetMethod() IsNot Nothing AndAlso spi.GetGetMethod().IsStatic) OrElse (spi.GetSetMethod() IsNot Nothing AndAlso spi.GetSetMethod().IsStatic)
                    If Not spi.CanWrite Then
                        s = "ReadOnly Property " & s
                    ElseIf Not spi.CanRead Then
                        s = "WriteOnly Property " & s
                    Else
                        s = "Property " & s
                    End If

                Case Else
                    Return
            End Select

            ' &H1000000 alone gives Private and &H2000000 alone gives Friend; both bits or neither
            ' give Public.
            Select Case (flags And &H3000000)
                Case &H1000000
                    s = "Private " & s

                Case &H2000000
                    s = "Friend " & s

                Case &H3000000
                    s = "Public " & s

                Case Else
                    s = "Public " & s
            End Select

            ' Shared is added only when &H800 is set, because without it the listing already holds
            ' only static or only instance members.
            If shared_ And ((flags And &H800) <> 0) Then
                s = "Shared " & s
            End If
        End If

        If s IsNot Nothing AndAlso Not dict.ContainsKey(s) Then
            Dim typename As String = Nothing
            ' For operation 12 (the low five bits) the value records the declaring type's name,
            ' adjusted against an empty import set. NetNames writes the first such value as
            ' type_name.
            If (flags And &H1F) = 12 Then
                Dim tmpimportdefs As New ImportDefs("", False)
                typename = Me.factoryimpl_.AdjustedTypeName(t, Nothing, tmpimportdefs, flags, True, True)
            End If
            dict.Add(s, typename)
        End If
    End Sub

    ''' <summary>
    ''' Ignores Nothing, which callers pass when a type yields no entry. A duplicate keeps the first
    ''' entry.
    ''' </summary>
    Private Sub AddNetTypeName(ByVal dict As Dictionary(Of String, String), ByVal name As String)
        If name IsNot Nothing AndAlso Not dict.ContainsKey(name) Then
            dict.Add(name, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Fills dict for this context only, walking list 0 then list 1 and choosing work by the
    ''' operation in the low five flag bits. Only operation 10 returns a string, and only when it
    ''' finds a match; that ends the parent walk in NetNames. Otherwise it returns Nothing and the
    ''' result is left in dict. Three prefix modes are derived first: onames, eprefix and
    ''' defaultprefix.
    ''' </summary>
    Private Function BuildNetNames(ByVal Flags As Integer, ByVal Prefix As String, ByVal imps As List(Of String), ByVal importdefs As ImportDefs, ByVal dict As Dictionary(Of String, String)) As String
        Dim operation As Integer = Flags And &H1F
        ' onames lists constructors: static listing (&H10000) with an empty Prefix.
        Dim onames As Boolean = (Flags And &H10000) <> 0 AndAlso String.IsNullOrEmpty(Prefix)
        ' eprefix marks a prototype listing whose Prefix ends in "*". The star is removed below,
        ' and the flag is passed on as needparams.
        Dim eprefix As Boolean = (Flags And &H100000) <> 0 AndAlso Not onames AndAlso Prefix.EndsWith("*")
        ' defaultprefix lists default members for a prototype listing when Prefix is "*", or when
        ' Prefix is empty and &H10000 is clear.
        Dim defaultprefix As Boolean = (Flags And &H100000) <> 0 AndAlso ((Prefix = "*") Or ((Flags And &H10000) = 0 AndAlso String.IsNullOrEmpty(Prefix)))

        If eprefix Then
            Prefix = Left(Prefix, Len(Prefix) - 1)
        End If

        For i As Integer = 0 To 1

            ' i2 counts only entries with a loaded assembly in the current list, because entries
            ' without one leave through Continue For before the increment. Operation 9 uses it to
            ' skip the first system entry.
            Dim i2 As Integer = 0

            For Each entry As Reference In Me.references_(i)

                Dim assemb As Reflection.Assembly = entry.assemb
                If assemb Is Nothing Then
                    ' An entry with only a reference string appears only for operation 9 on list 1
                    ' with &H1000 clear, written as "!" followed by the string.
                    If operation = 9 AndAlso (Flags And &H1000) = 0 AndAlso i = 1 Then
                        Dim name As String = "!" & entry.reference
                        If Not dict.ContainsKey(name) Then
                            dict.Add(name, Nothing)
                        End If
                    End If
                    Continue For
                End If

                Select Case operation
                    Case 4, 12
                        ' A first import ending in "*" names a generic type without its arity.
                        ' Each visible generic definition whose full name before the backtick
                        ' equals some import prefix plus that name is added. For example, "List*"
                        ' with prefix "System.Collections.Generic" matches
                        ' "System.Collections.Generic.List`1".
                        If imps(0).EndsWith("*") Then
                            Dim ptype As String = Left(imps(0), Len(imps(0)) - 1)
                            Dim types As Type() = Me.GetAllowedTypes(assemb)
                            For Each t As Type In types
                                If t.IsGenericTypeDefinition AndAlso t.IsVisible Then
                                    For Each importpref As String In importdefs.Imps
                                        Dim testname As String = importpref
                                        If Not String.IsNullOrEmpty(testname) Then
                                            testname &= "."
                                        End If
                                        testname &= ptype

                                        Dim testname2 As String = t.FullName
                                        Dim index As Integer = InStr(testname2, "`")
                                        If index > 0 Then
                                            testname2 = Left(testname2, index - 1)
                                        End If

                                        If String.Compare(testname2, testname, True) = 0 Then
                                            Dim prototype As String = Me.factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, Flags, True, False)
                                            Me.AddNetTypeName(dict, prototype)
                                        End If
                                    Next importpref
                                End If
                            Next t
                            Exit Select
                        End If

                        ' For each type named by an import, this adds its default members, its
                        ' constructors, or the members named by Prefix, depending on the mode. An
                        ' interface also gets Object's members, because reflection does not report
                        ' those on interface types.
                        For Each impprefix As String In imps
                            Dim t As Type = Me.FindTypeOrSubType(assemb, impprefix)

                            If t IsNot Nothing Then
                                If defaultprefix Then
                                    Dim mis As System.Reflection.MemberInfo() = t.GetDefaultMembers()
                                    For Each mi As System.Reflection.MemberInfo In mis
                                        Me.AddNetMemberPrototype(dict, importdefs, Flags, "", mi, True, t, False)
                                    Next
                                ElseIf onames Then
                                    Dim cis As System.Reflection.ConstructorInfo() = t.GetConstructors()
                                    For Each ci As System.Reflection.ConstructorInfo In cis
                                        Me.AddNetMemberPrototype(dict, importdefs, Flags, "", ci, False, t, False)
                                    Next
                                Else
                                    Me.AddNetMembers(dict, importdefs, Flags, Prefix, eprefix, t, False)
                                    If t.IsInterface Then
                                        Me.AddNetMembers(dict, importdefs, Flags, Prefix, eprefix, GetType(Object), False)
                                    End If
                                End If
                            End If
                        Next
                        ' Unless static or event listing or default members were asked for, this
                        ' also adds the extension methods for the type named by the first import,
                        ' once per merged prefix. They are flagged static so that GetMemberName
                        ' accepts them, and marked as extensions so that the receiver parameter is
                        ' left out.
                        If ((Flags And &H10000) = 0 AndAlso (Flags And &H40000) = 0) And Not defaultprefix Then
                            Dim ebt As Type = Me.FindTypeForExtensions(imps(0))
                            If ebt IsNot Nothing Then
                                For Each ip As String In importdefs.Imps
                                    Dim needle As String = ip
                                    ' Each merged prefix is first rewritten to a CLR name, because
                                    ' GetExtensionModules looks it up with Assembly.GetType.
                                    Me.AdjustToNetTypeName(needle, New List(Of String))
                                    Dim mis2 As Reflection.MethodInfo() = Me.GetExtensionMethods(assemb, ebt, needle, Prefix)
                                    If mis2 IsNot Nothing Then
                                        For Each mi2 As Reflection.MethodInfo In mis2
                                            If (Flags And &H100000) <> 0 Then
                                                Me.AddNetMemberPrototype(dict, importdefs, Flags Or &H10000, Prefix, mi2, False, mi2.DeclaringType, True)
                                            Else
                                                Me.AddNetMemberName(dict, importdefs, Flags Or &H10000, mi2, mi2.DeclaringType, True)
                                            End If
                                        Next mi2
                                    End If
                                Next
                            End If
                        End If
                        Exit Select

                    ' Operation 3 lists the members of each type named by imps. With &H20000 it
                    ' lists the type's allowed nested types instead, each tagged by
                    ' GetNetTypeKind. An interface also gets Object's members unless &H400000 is
                    ' set.
                    Case 3
                        For Each imp As String In imps
                            Dim t As Type = Me.FindTypeOrSubType(assemb, imp)
                            If t IsNot Nothing Then
                                If (Flags And &H20000) <> 0 Then
                                    For Each t2 As Type In t.GetNestedTypes()
                                        If Me.factoryimpl_.IsTypeAllowed(t2) Then
                                            Dim str As String = t2.Name & Me.GetNetTypeKind(t2)
                                            If Not dict.ContainsKey(str) Then
                                                dict.Add(str, Nothing)
                                            End If
                                        End If
                                    Next
                                Else
                                    Me.AddNetMembers(dict, importdefs, Flags, t, False)
                                    If t.IsInterface And ((Flags And &H400000) = 0) Then
                                        Me.AddNetMembers(dict, importdefs, Flags, GetType(Object), False)
                                    End If
                                End If
                            End If
                        Next
                        ' This works like the extension pass above, but it skips empty merged
                        ' prefixes and accepts any method name.
                        If ((Flags And &H10000) = 0 AndAlso (Flags And &H40000) = 0 AndAlso (Flags And &H400000) = 0) AndAlso (Not defaultprefix) Then
                            Dim ebt As Type = Me.FindTypeForExtensions(imps(0))
                            If ebt IsNot Nothing Then
                                For Each ip2 As String In importdefs.Imps
                                    If Not String.IsNullOrEmpty(ip2) Then
                                        Dim needle As String = ip2
                                        Me.AdjustToNetTypeName(needle, New List(Of String))

                                        Dim mis As Reflection.MethodInfo() = Me.GetExtensionMethods(assemb, ebt, needle, Nothing)
                                        If mis IsNot Nothing Then
                                            For Each mi As Reflection.MethodInfo In mis
                                                If (Flags And &H100000) <> 0 Then
                                                    Me.AddNetMemberPrototype(dict, importdefs, Flags Or &H10000, "", mi, False, mi.DeclaringType, True)
                                                Else
                                                    Me.AddNetMemberName(dict, importdefs, Flags Or &H10000, mi, mi.DeclaringType, True)
                                                End If
                                            Next mi
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        Exit Select

                    ' Operation 7 lists the adjusted names of loaded system references only.
                    Case 7
                        If i = 0 Then
                            Dim str As String = NetUtil.AdjustedAssemblyName(assemb, Nothing)
                            If Not dict.ContainsKey(str) Then
                                dict.Add(str, Nothing)
                            End If
                        End If
                        Exit Select

                    Case 9
                        ' Operation 9 needs &H100 clear. On list 0 it skips the first loaded
                        ' entry, and on list 1 it also needs &H200 clear. Without &H1000 a line
                        ' reads "'#Reference $#name" for system entries and "'#Reference #name"
                        ' for user entries; with &H1000 it reads "location|name".
                        If (Flags And &H100) = 0 AndAlso ((i = 0 AndAlso i2 >= 1) OrElse ((Flags And &H200) = 0 AndAlso i = 1 AndAlso i2 < Integer.MaxValue)) Then
                            Dim str As String = Nothing
                            If (Flags And &H1000) = 0 Then
                                str = "'#Reference " & If(i = 0, "$", "") & "#" & NetUtil.AdjustedAssemblyName(assemb, Prefix)
                            Else
                                str = assemb.Location & "|" & NetUtil.AdjustedAssemblyName(assemb, Prefix)
                            End If
                            If Not dict.ContainsKey(str) Then
                                dict.Add(str, Nothing)
                            End If
                        End If
                        Exit Select

                    ' Operation 10 rewrites each merged import followed by imps(0) to a CLR name.
                    ' The first allowed type whose namespace equals that name yields a Namespace
                    ' description. Otherwise, a type whose adjusted name equals it, or continues
                    ' with "(", yields a Type description. For example, import
                    ' "System.Collections" and imps(0) "Generic" describe the namespace with
                    ' symbol_name "Generic".
                    Case 10
                        For Each imp As String In importdefs.Imps

                            Dim imp2 As String = imp
                            If Not String.IsNullOrEmpty(imp2) Then
                                imp2 &= "."
                            End If
                            imp2 &= imps(0)
                            Me.AdjustToNetTypeName(imp2, New List(Of String))

                            Dim len2 As Integer = Len(imp2)
                            Dim types As Type() = Me.GetAllowedTypes(assemb)

                            For Each t As Type In types
                                ' StrComp with CompareMethod.Text ignores case, so a namespace
                                ' written in another case still matches.
                                If StrComp(t.Namespace, imp2, CompareMethod.Text) = 0 Then
                                    Dim sb As New Text.StringBuilder
                                    Dim s As String = t.Namespace
                                    Dim index As Integer = s.LastIndexOf("."c)
                                    If index <> -1 Then
                                        s = s.Substring(index + 1)
                                    End If
                                    sb.AppendLine()
                                    sb.AppendLine("symbol_kind=Namespace")
                                    sb.AppendLine("symbol_name=" & s)
                                    sb.AppendLine("type_name=" & t.Namespace)
                                    sb.AppendLine("assembly_name=" & t.Assembly.FullName)
                                    Return sb.ToString()
                                End If

                                Dim name As String = Me.factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, Flags, False, False)
                                Dim flag As Boolean = False
                                If name.StartsWith(imp2, StringComparison.InvariantCultureIgnoreCase) Then
                                    Dim index As Integer = Len(name)
                                    ' Chars is zero-based, so len2 indexes the character just
                                    ' after the match. For name "Foo.Bar(Of T)" and imp2
                                    ' "Foo.Bar", len2 = 7 and Chars(7) is "(", so a generic type
                                    ' matches without its argument list.
                                    If len2 = index OrElse (len2 < index AndAlso name.Chars(len2) = "("c) Then
                                        flag = True
                                    End If
                                End If
                                If flag Then
                                    Dim sb As New Text.StringBuilder
                                    Dim s As String = Left(name, len2)
                                    Dim index As Integer = s.LastIndexOf("."c)
                                    If index <> -1 Then
                                        s = s.Substring(index + 1)
                                    End If
                                    sb.AppendLine()
                                    sb.AppendLine("symbol_kind=Type")
                                    sb.AppendLine("symbol_name=" & s)
                                    sb.AppendLine("type_name=" & name)
                                    sb.AppendLine("assembly_name=" & t.Assembly.FullName)
                                    Return sb.ToString()
                                End If
                            Next t
                        Next imp
                        Exit Select

                    ' Operation 6 adds nothing and leaves dict as it is.
                    Case 6
                        Exit Select

                    Case Else
                        '
                        ' Types, Classes, Methods, Static, Properties, Events, Enums
                        '
                        Dim types As Type() = Me.GetAllowedTypes(assemb)
                        ' Operation 15 passes seclass True to AdjustedTypeName for every type it
                        ' lists.
                        Dim seclass As Boolean = (operation = 15)
                        For Each t As Type In types
                            Dim name As String = Me.factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, Flags, False, seclass)
                            ' Names starting with "<" and the _Debug type are never listed.
                            If name = "FendaLin.Basic._Debug" OrElse name(0) = "<"c Then
                                Continue For
                            End If
                            Dim len1 As Integer = Len(name)
                            Select Case operation
                                ' Operation 1 lists the next level of a dotted name. With &H4000
                                ' each type adds its part before the last dot. Otherwise, an empty
                                ' Prefix adds the first segment tagged " O". A Prefix adds the
                                ' segment after "Prefix.", tagged " O" when more dots follow, or
                                ' the last segment with its kind tag when no "+" remains.
                                Case 1
                                    Dim name2 As String = Nothing
                                    If (Flags And &H4000) <> 0 Then
                                        Dim index As Integer = InStrRev(name, ".")
                                        If index > 0 Then
                                            name2 = Left(name, index - 1)
                                        End If
                                    Else
                                        Dim len2 As Integer = Len(Prefix)
                                        If len2 = 0 Then
                                            Dim index As Integer = InStr(name, ".")
                                            If index > 0 Then
                                                name2 = Left(name, index - 1) & " O"
                                            End If
                                        ElseIf len2 < len1 AndAlso name(len2) = "."c AndAlso StrComp(Prefix, Left(name, len2), CompareMethod.Text) = 0 Then
                                            Dim index As Integer = InStr(len2 + 2, name, ".")
                                            If index > 0 Then
                                                ' For Prefix "System" (len2 6) and name
                                                ' "System.IO.File", the next dot is at 10 and
                                                ' Mid(name, 8, 2) gives "IO", added as "IO O".
                                                name2 = Mid(name, len2 + 2, index - len2 - 2) & " O"
                                            ElseIf InStr(len2 + 2, name, "+") = 0 Then
                                                name2 = Mid(name, len2 + 2) & Me.GetNetTypeKind(t)
                                            End If
                                        End If
                                    End If
                                    Me.AddNetTypeName(dict, name2)
                                    Exit Select

                                Case 2
                                    ' When both bits of &HC00 are set, only interfaces are kept.
                                    ' Otherwise &H100 keeps only non-abstract types with a public
                                    ' constructor, and names a COM import with a coclass interface
                                    ' after that interface.
                                    If (Flags And &HC00) = &HC00 Then
                                        If Not t.IsInterface Then
                                            Continue For
                                        End If
                                    ElseIf (Flags And &H100) <> 0 Then
                                        If t.IsAbstract OrElse t.GetConstructors().Length = 0 Then
                                            Continue For
                                        End If
                                        Dim coclass As Type = NetContextImpl.GetCoClass(t)
                                        If coclass IsNot Nothing Then
                                            name = Me.factoryimpl_.AdjustedTypeName(coclass, Nothing, importdefs, Flags, False, seclass)
                                        End If
                                    End If
                                    ' With &H4000, only non-nested types directly under Prefix are
                                    ' added with their kind tag; when Prefix is empty, only those
                                    ' whose names have no dot at all.
                                    If (Flags And &H4000) <> 0 Then
                                        Dim ilen As Integer = Len(Prefix)
                                        If ilen = 0 Then
                                            If (Not t.IsNested) AndAlso Not name.Contains(".") Then
                                                Me.AddNetTypeName(dict, name & Me.GetNetTypeKind(t))
                                            End If
                                            Exit Select
                                        End If
                                        If (Not t.IsNested) AndAlso StrComp(Prefix & ".", Left(name, ilen + 1), CompareMethod.Text) = 0 Then
                                            Dim name3 As String = Mid(name, ilen + 2)
                                            If Not name3.Contains(".") Then
                                                Me.AddNetTypeName(dict, name3 & Me.GetNetTypeKind(t))
                                            End If
                                        End If
                                    Else
                                        For Each tmp As String In imps
                                            Dim s As String = Nothing
                                            Dim ilen As Integer = Len(tmp)
                                            If Right(tmp, 1) = "*" Then
                                                '
                                                ' Look for a possible generic type definition match.
                                                '
                                                If t.IsGenericTypeDefinition AndAlso Mid(name, ilen, 1) = "(" Then
                                                    ilen -= 1

                                                    If StrComp(Left(name, ilen), Left(tmp, ilen), CompareMethod.Text) = 0 Then

                                                        ' The later of the last "." and the last "+" within
                                                        ' the matched part marks where the short name
                                                        ' starts. In the example above, the dot at 4 gives
                                                        ' "List(Of T)" followed by the kind tag.
                                                        Dim index1 As Integer = InStrRev(name, ".", ilen)
                                                        Dim index2 As Integer = InStrRev(name, "+", ilen)

                                                        If index2 > index1 Then
                                                            index1 = index2
                                                        End If

                                                        If index1 > 0 Then
                                                            s = Mid(name, index1 + 1) & Me.GetNetTypeKind(t)

                                                        ElseIf InStr(ilen + 2, name, "+") = 0 Then
                                                            s = name & Me.GetNetTypeKind(t)
                                                        End If
                                                    End If
                                                End If

                                            ElseIf ilen = 0 Then
                                                ' An empty import adds a type's first namespace
                                                ' segment tagged " O", or the whole name with its
                                                ' kind when it has no dot.
                                                Dim index As Integer = InStr(name, ".")
                                                If index > 0 Then
                                                    s = Left(name, index - 1) & " O"
                                                Else
                                                    s = name & Me.GetNetTypeKind(t)
                                                End If

                                            ElseIf ilen < len1 AndAlso name(ilen) = "."c AndAlso StrComp(Left(name, ilen), tmp, CompareMethod.Text) = 0 Then
                                                Dim index As Integer = InStr(ilen + 2, name, ".")
                                                If index > 0 Then
                                                    s = Mid(name, ilen + 2, index - ilen - 2) & " O"
                                                ElseIf InStr(ilen + 2, name, "+") = 0 Then
                                                    s = Mid(name, ilen + 2) & Me.GetNetTypeKind(t)
                                                End If
                                            End If

                                            Me.AddNetTypeName(dict, s)
                                        Next
                                    End If
                                    Exit Select

                                ' Operation 15 handles non-abstract types under each non-empty
                                ' import. It adds the next segment tagged " O" when more dots
                                ' follow, otherwise the remaining name with its kind; for example,
                                ' import "A" and name "A.B.C" add "B O".
                                Case 15
                                    If Not t.IsAbstract Then
                                        For Each prefix1 As String In imps
                                            Dim len2 As Integer = Len(prefix1)
                                            If len2 > 0 AndAlso len2 < len1 AndAlso name(len2) = "."c AndAlso StrComp(Left(name, len2), prefix1, CompareMethod.Text) = 0 Then
                                                Dim s As String = Nothing
                                                Dim index As Integer = InStr(len2 + 2, name, ".")
                                                If index = 0 Then
                                                    s = Mid(name, len2 + 2) & Me.GetNetTypeKind(t)
                                                Else
                                                    s = Mid(name, len2 + 2, index - len2 - 2) & " O"
                                                End If
                                                Me.AddNetTypeName(dict, s)
                                            End If
                                        Next
                                    End If
                                    Exit Select

                                Case Else
                                    Exit Select

                            End Select
                        Next t
                        Exit Select
                End Select

                i2 += 1
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the merged imports with defaults. Results are cached by Name, Nothing and
    ''' _AmbiguousType included.
    ''' </summary>
    Friend Function FindMember(ByVal Name As String) As Type
        Dim t As Type = Nothing
        If Me.findmembercache_.TryGetValue(Name, t) Then
            Return t
        End If

        Me.FindMemberNoCache(Name, Me.AllImportPrefixs(True), t)
        Me.findmembercache_.Add(Name, t)
        Return t
    End Function

    ''' <summary>
    ''' The cache used here is valid for one import list only. The list is joined with "|" after
    ''' each prefix, so {"", "System"} gives "|System|", and a different joined list empties the
    ''' cache first.
    ''' </summary>
    Friend Function FindMember(ByVal Name As String, ByVal ImportPrefixs As List(Of String)) As Type
        Dim sb As New Text.StringBuilder
        For Each impprefix As String In ImportPrefixs
            sb.Append(impprefix)
            sb.Append("|")
        Next
        Dim imps As String = sb.ToString()

        If imps <> Me.globalimports_ Then
            Me.globalimports_ = imps
            Me.globalfindmembercache_.Clear()
        End If

        Dim t As Type = Nothing
        If Me.globalfindmembercache_.TryGetValue(Name, t) Then
            Return t
        End If
        Me.FindMemberNoCache(Name, ImportPrefixs, t)
        Me.globalfindmembercache_.Add(Name, t)
        Return t
    End Function

    ''' <summary>
    ''' t accumulates over every loaded reference and then over the parent chain, so a parent's
    ''' different match also makes it ambiguous. Scanning stops as soon as t becomes _AmbiguousType.
    ''' </summary>
    Friend Sub FindMemberNoCache(ByVal Name As String, ByVal ImportPrefixs As List(Of String), ByRef t As Type)
        For i As Integer = 0 To 1
            For Each entry As Reference In Me.references_(i)
                Dim assemb As Reflection.Assembly = entry.assemb
                If assemb IsNot Nothing Then
                    Me.FindMember(assemb, Name, ImportPrefixs, t)
                    If t Is GetType(_AmbiguousType) Then
                        Return
                    End If
                End If
            Next
        Next
        If Me.parentcontextimpl_ IsNot Nothing Then
            Me.parentcontextimpl_.FindMemberNoCache(Name, ImportPrefixs, t)
        End If
    End Sub

    ''' <summary>
    ''' Checks only public static members, by name, ignoring case and including inherited ones.
    ''' </summary>
    Private Shared Function AnyMember(ByVal Type As Type, ByVal MemberName As String) As Boolean
        Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Static _
                Or BindingFlags.Public Or BindingFlags.FlattenHierarchy

        Dim mis As Reflection.MemberInfo() = Type.GetMember(MemberName, bf)
        Return mis IsNot Nothing AndAlso mis.Length > 0
    End Function

    ''' <summary>
    ''' Name has the form "type:member", split at its first colon. A type qualifies only when it has
    ''' a public static member of that name. For each import, FindType is tried on "import.type";
    ''' only when that finds nothing are the allowed types compared by adjusted name (empty import
    ''' set) against the joined name. For example, "Math:Sqrt" with import "System" finds
    ''' System.Math.
    ''' </summary>
    Private Sub FindMember(ByVal assemb As Reflection.Assembly _
            , ByVal Name As String _
            , ByVal ImportPrefixs As List(Of String) _
            , ByRef t As Type)
        Dim index As Integer = InStr(Name, ":", CompareMethod.Binary)
        Dim prefix As String = Left(Name, index - 1)
        Dim member As String = Mid(Name, index + 1)
        ' An empty member part never matches anything, so t is left as it was.
        If String.IsNullOrEmpty(member) Then
            Return
        End If
        For Each impprefix As String In ImportPrefixs
            Dim t2 As Type = Nothing
            If Not String.IsNullOrEmpty(impprefix) AndAlso Not String.IsNullOrEmpty(prefix) Then
                t2 = Me.FindType(assemb, impprefix & "." & prefix)
                If t2 IsNot Nothing AndAlso NetContextImpl.AnyMember(t2, member) Then
                    If t IsNot Nothing AndAlso t IsNot t2 Then
                        t = GetType(_AmbiguousType)
                        Return
                    End If
                    t = t2
                End If
            End If
            ' Once the direct lookup finds a type, even one without the member, the full scan for
            ' this import is skipped.
            If t2 IsNot Nothing Then
                Continue For
            End If
            Dim tname As String = impprefix
            If Not String.IsNullOrEmpty(tname) AndAlso Not String.IsNullOrEmpty(prefix) Then
                tname &= "."
            End If
            If Not String.IsNullOrEmpty(prefix) Then
                tname &= prefix
            End If
            Dim types As Type() = Me.GetAllowedTypes(assemb)
            For Each t2 In types
                Dim tmpimportdefs As New ImportDefs("", False)
                Dim tmp As String = Me.factoryimpl_.AdjustedTypeName(t2, Nothing, tmpimportdefs, 0, True, True)
                If StrComp(tname, tmp, CompareMethod.Text) = 0 AndAlso NetContextImpl.AnyMember(t2, member) Then
                    If t IsNot Nothing AndAlso t IsNot t2 Then
                        t = GetType(_AmbiguousType)
                        Return
                    End If
                    t = t2
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' A leading ";" asks for the name exactly as written, with only the empty prefix, instead of
    ''' under every merged import. The ";" is stripped before the cache lookup.
    ''' </summary>
    Friend Function FindType(ByVal TypeName As String) As Type
        Dim useallimports As Boolean = Not TypeName.StartsWith(";")
        If Not useallimports Then
            TypeName = Mid(TypeName, 2)
        End If
        Dim t As Type = Nothing
        If Me.findtypecache_.TryGetValue(TypeName, t) Then
            Return t
        End If

        Me.FindTypeNoCache(TypeName, Me.AllImportPrefixs(useallimports), t)
        Me.findtypecache_.Add(TypeName, t)
        Return t
    End Function

    Private Sub FindTypeNoCache(ByVal TypeName As String, ByVal ImportPrefixs As List(Of String), ByRef t As Type)
        ' A name written with an import alias (UseAlias) is read back through it.
        TypeName = Me.AllImportDefs(False).ExpandAlias(TypeName)
        ' As in FindMemberNoCache, every loaded reference is scanned before the parent, and
        ' _AmbiguousType ends the scan.
        For i As Integer = 0 To 1
            For Each entry As Reference In Me.references_(i)
                Dim assemb As Reflection.Assembly = entry.assemb
                If assemb IsNot Nothing Then
                    Me.FindType(assemb, TypeName, ImportPrefixs, t)
                    If t Is GetType(_AmbiguousType) Then
                        Return
                    End If
                End If
            Next
        Next
        If Me.parentcontextimpl_ IsNot Nothing Then
            Me.parentcontextimpl_.FindTypeNoCache(TypeName, ImportPrefixs, t)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first type found under TypeName, scanning references and then ancestors, for
    ''' extension-method listings. A name resolving to Object ends the search with Nothing.
    ''' </summary>
    Private Function FindTypeForExtensions(ByVal TypeName As String) As Type
        For i As Integer = 0 To 1
            For Each entry As Reference In Me.references_(i)
                Dim assemb As Reflection.Assembly = entry.assemb
                If assemb IsNot Nothing Then
                    Dim t As Type = Me.FindType(assemb, TypeName)

                    If t Is GetType(Object) Then
                        Return Nothing
                    End If

                    If t IsNot Nothing Then
                        Return t
                    End If
                End If
            Next
        Next
        If Me.parentcontextimpl_ IsNot Nothing Then
            Return Me.parentcontextimpl_.FindTypeForExtensions(TypeName)
        End If
        Return Nothing
    End Function

    Private Function FindType(ByVal assemb As Reflection.Assembly, ByVal TypeName As String) As Type
        ' A trailing "*" means any arity from 1 to 9: "List*" tries "List`1", then "List`2", and
        ' so on, and returns the first that exists.
        If Not TypeName.EndsWith("*") Then
            Return Me.FindTypeOrSubType(assemb, TypeName)
        End If

        For i As Integer = 1 To 9

            Dim typename2 As String = Left(TypeName, Len(TypeName) - 1) & "`" & i
            Dim t As Type = Me.FindTypeOrSubType(assemb, typename2)

            If t IsNot Nothing Then
                Return t
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first dot outside square brackets, or 0. For "A[B.C].D",
    ''' the dot at 4 sits inside brackets and 7 is returned.
    ''' </summary>
    Private Shared Function FindDotForward(ByVal s As String) As Integer
        Dim level As Integer = 0

        For i As Integer = 1 To s.Length - 1
            Select Case Mid(s, i, 1)
                Case "["
                    level += 1

                Case "]"
                    level -= 1

                Case "."
                    If level = 0 Then
                        Return i
                    End If
            End Select
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Scans from the end for the last dot outside square brackets. For "A.B[C.D]", the dot at 6 is
    ''' inside brackets and 2 is returned.
    ''' </summary>
    Private Shared Function FindDotReverse(ByVal s As String) As Integer
        Dim level As Integer = 0

        For i As Integer = s.Length To 1 Step -1
            Select Case Mid(s, i, 1)
                Case "]"
                    level += 1

                Case "["
                    level -= 1

                Case "."
                    If level = 0 Then
                        Return i
                    End If
            End Select
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Resolves a dotted name that may run into nested types. A direct case-insensitive GetType is
    ''' tried first. Failing that, trailing segments are dropped until a prefix resolves, and the
    ''' dropped segments are put back one at a time with "+", each step checked with IsTypeAllowed.
    ''' For example, "Outer.Inner.Leaf" resolves "Outer", then tries "Outer+Inner" and
    ''' "Outer+Inner+Leaf".
    ''' </summary>
    Private Function FindTypeOrSubType(ByVal assemb As Reflection.Assembly, ByVal TypeName As String) As Type
        If String.IsNullOrEmpty(TypeName) Then
            Return Nothing
        End If

        Dim t As Type = assemb.GetType(TypeName, False, True)

        ' _Debug and _TypeProxy names are served from this assembly when the core library is
        ' searched, so they resolve once per lookup.
        If t Is Nothing AndAlso assemb Is NetContextImpl.mscorlibassembly_ Then
            If TypeName = "FendaLin.Basic._Debug" OrElse TypeName.StartsWith("FendaLin.Basic._TypeProxy") Then
                t = NetContextImpl.thisassembly_.GetType(TypeName)
            End If
        End If

        If t IsNot Nothing Then
            ' A type whose Assembly is neither assemb nor this assembly is refused, so a type is
            ' found only through the reference that defines it.
            If t.Assembly Is assemb OrElse t.Assembly Is NetContextImpl.thisassembly_ Then
                If Me.factoryimpl_.IsTypeAllowed(t) Then
                    Return t
                End If
            End If
            ' A refused direct hit is cleared so that the nested-type search below runs on the
            ' same name.
            t = Nothing
        End If

        Dim tn As String = TypeName
        While t Is Nothing

            Dim index As Integer = FindDotReverse(tn)
            If index = 0 Then
                Exit While
            End If

            tn = Left(tn, index - 1)
            If Not String.IsNullOrEmpty(tn) Then
                t = assemb.GetType(tn, False, True)
            End If
        End While

        If t Is Nothing Then
            Return Nothing
        End If

        ' The remainder after the resolved prefix and its dot is re-added as nested types: with tn
        ' "Outer" and TypeName "Outer.Inner.Leaf", littlechildname is "Inner.Leaf".
        Dim littlechildname As String = Mid(TypeName, Len(tn) + 2)

        Do
            Dim index As Integer = FindDotForward(littlechildname)
            If index = 0 Then
                tn &= "+" & littlechildname
                littlechildname = Nothing
            Else
                tn &= "+" & Left(littlechildname, index - 1)
                littlechildname = Mid(littlechildname, index + 1)
            End If

            Dim newt As Type = assemb.GetType(tn, False, True)
            ' A disallowed nested type counts as not found, which ends the walk with Nothing.
            If newt IsNot Nothing AndAlso Not Me.factoryimpl_.IsTypeAllowed(newt) Then
                newt = Nothing
            End If

            If littlechildname Is Nothing Then
                Return newt
            End If

            t = newt
        Loop While t IsNot Nothing
        Return t
    End Function

    ''' <summary>
    ''' Tries TypeName under each import, where an empty import means the name as written. A second,
    ''' different match sets t to _AmbiguousType and stops. With imports {"", "System"} and
    ''' "String", only the second lookup finds System.String.
    ''' </summary>
    Private Sub FindType(ByVal assemb As Reflection.Assembly _
            , ByVal TypeName As String _
            , ByVal ImportPrefixs As List(Of String) _
            , ByRef t As Type)
        If String.IsNullOrEmpty(TypeName) Then
            Return
        End If
        For Each impprefix As String In ImportPrefixs
            Dim tn2 As String = Nothing
            If String.IsNullOrEmpty(impprefix) Then
                tn2 = TypeName
            Else
                tn2 = impprefix & "." & TypeName
            End If
            Dim newt As Type = Me.FindType(assemb, tn2)
            If newt IsNot Nothing Then
                If t IsNot Nothing AndAlso newt IsNot t Then
                    t = GetType(_AmbiguousType)
                    Return
                End If
                t = newt
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the member name plus a kind tag, or Nothing for members the factory rejects,
    ''' constructors, generic method definitions, and methods whose static-ness differs from
    ''' &amp;H10000 or which IsMethodVisible hides. Methods get " A", or " R" when listed as
    ''' extensions; properties and non-enum fields get " B"; enum fields " E"; events " D"; nested
    ''' types their GetNetTypeKind tag.
    ''' </summary>
    Private Function GetMemberName(ByVal m As Reflection.MemberInfo, ByVal flags As Integer, ByVal t As Type, ByVal extend As Boolean) As String
        If Not Me.factoryimpl_.IsMemberAllowed(t, m) Then
            Return Nothing
        End If

        Select Case m.MemberType
            Case Reflection.MemberTypes.Constructor
                Return Nothing

            Case Reflection.MemberTypes.Method
                Dim mi As Reflection.MethodInfo = DirectCast(m, Reflection.MethodInfo)
                If mi.IsGenericMethodDefinition Then
                    Exit Select
                End If
                If (mi.IsStatic) = ((flags And &H10000) <> 0) AndAlso IsMethodVisible(mi, t) Then
                    If extend Then
                        Return m.Name & " R"
                    End If
                    Return m.Name & " A"
                End If

            Case Reflection.MemberTypes.Property
                Return m.Name & " B"

            Case Reflection.MemberTypes.Field
                Return m.Name & If(t.IsEnum, " E", " B")

            Case Reflection.MemberTypes.Event
                Return m.Name & " D"

            Case Reflection.MemberTypes.NestedType
                Return m.Name & Me.GetNetTypeKind(DirectCast(m, Type))
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the first test that holds, in order. The order matters: an enum is also a value type,
    ''' so testing value types first would tag enums " J", and a primitive is a value type too.
    ''' </summary>
    Private Function GetNetTypeKind(ByVal t As Type) As String
        If t.IsPrimitive Then
            Return " G"
        ElseIf t.IsEnum Then
            Return " F"
        ElseIf t.IsValueType AndAlso Not t.IsGenericTypeDefinition Then
            ' Assume that generic types will always be classes.
            Return " J"
        ElseIf t.IsInterface Then
            Return " K"
        ElseIf NetTypeImpl.IsDelegate(t) Then
            Return " L"
        End If
        Return " H"
    End Function

    ''' <summary>
    ''' Adjusts against the merged imports without defaults, with flags 0, and appends the kind tag.
    ''' </summary>
    Private Function GetNetTypeName(ByVal t As Type) As String
        Return Me.factoryimpl_.AdjustedTypeName(t, Nothing, Me.AllImportDefs(False), 0, True, True) & Me.GetNetTypeKind(t)
    End Function

    ''' <summary>
    ''' Looks for "&lt;assembly file name&gt;.xml" in nine folders in order and returns the first
    ''' existing path, or Nothing. The folders are the assembly's own folder, the current directory,
    ''' six reference-assembly framework folders under Program Files (the x86 one first at each
    ''' level), and last a culture folder such as "en" under the system root's framework folder.
    ''' </summary>
    Public Function GetDocFile(ByVal assemb As Reflection.Assembly) As String

        Dim dir As String = IO.Path.GetDirectoryName(assemb.Location)
        Dim file As String = IO.Path.GetFileNameWithoutExtension(assemb.Location) & ".xml"

        ' The " (x86)" folders are formed by appending to the ProgramFiles value.
        Dim pf As String = Environment.GetEnvironmentVariable("ProgramFiles")
        For i As Integer = 0 To 8

            Select Case i
                Case 1
                    dir = CurDir()

                Case 2
                    dir = pf & " (x86)\Reference Assemblies\Microsoft\Framework\v4.0"

                Case 3
                    dir = pf & "\Reference Assemblies\Microsoft\Framework\v4.0"

                Case 4
                    dir = pf & " (x86)\Reference Assemblies\Microsoft\Framework\v3.5"

                Case 5
                    dir = pf & "\Reference Assemblies\Microsoft\Framework\v3.5"

                Case 6
                    dir = pf & " (x86)\Reference Assemblies\Microsoft\Framework\v3.0"

                Case 7
                    dir = pf & "\Reference Assemblies\Microsoft\Framework\v3.0"

                Case 8
                    dir = Environment.GetEnvironmentVariable("SystemRoot") & "\Microsoft.NET\Framework\v2.0.50727\" & System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            End Select

            If IO.File.Exists(dir & "\" & file) Then
                Return dir & "\" & file
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the parameter part of a doc-file member ID: types joined by commas with no spaces, in
    ''' parentheses. No parameters give Nothing, so a parameterless method's key carries no "()".
    ''' For example, (String, Int32) gives "(System.String,System.Int32)".
    ''' </summary>
    Private Function GetDocParameters(ByVal pis As Reflection.ParameterInfo()) As String
        Dim s As String = Nothing
        If pis Is Nothing OrElse pis.Length = 0 Then
            Return Nothing
        End If

        For Each pi As Reflection.ParameterInfo In pis
            If s <> Nothing Then
                s &= ","
            End If
            s &= Me.GetDocTypeName(pi.ParameterType)
        Next
        Return "(" & s & ")"
    End Function

    ''' <summary>
    ''' Forms a doc-file member ID from a kind prefix, the doc type name and the member. Methods use
    ''' "M:", with "#ctor" as the name for constructors, and events, fields and properties use "E:",
    ''' "F:" and "P:". For example, Substring(Int32) on String gives
    ''' "M:System.String.Substring(System.Int32)". Other member kinds give Nothing.
    ''' </summary>
    Private Function GetDocSummary(ByVal m As Reflection.MemberInfo, ByVal t As Type) As String
        Dim summary As String = Nothing
        Dim typename As String = Me.GetDocTypeName(t)
        Dim assemb As Reflection.Assembly = t.Assembly
        Select Case m.MemberType
            Case Reflection.MemberTypes.Constructor
                Dim ci As Reflection.ConstructorInfo = DirectCast(m, Reflection.ConstructorInfo)
                summary = Me.GetDocSummary(assemb, "M:" & typename & ".#ctor" & Me.GetDocParameters(ci.GetParameters()))

            Case Reflection.MemberTypes.Event
                summary = Me.GetDocSummary(assemb, "E:" & typename & "." & m.Name)

            Case Reflection.MemberTypes.Method
                Dim mi As Reflection.MethodInfo = DirectCast(m, Reflection.MethodInfo)
                summary = Me.GetDocSummary(assemb, "M:" & typename & "." & m.Name & Me.GetDocParameters(mi.GetParameters()))

            Case Reflection.MemberTypes.Field
                summary = Me.GetDocSummary(assemb, "F:" & typename & "." & m.Name)

            Case Reflection.MemberTypes.Property
                summary = Me.GetDocSummary(assemb, "P:" & typename & "." & m.Name)
        End Select
        Return summary
    End Function

    ''' <summary>
    ''' A different assembly loads its own doc file, and the cache is replaced only when the load
    ''' succeeds; a load failure returns Nothing and leaves the old cache. The summary found for key
    ''' has tabs and line breaks turned into spaces, runs of spaces collapsed and its ends trimmed.
    ''' </summary>
    Private Function GetDocSummary(ByVal assemb As Reflection.Assembly, ByVal key As String) As String
        Dim xdoc As System.Xml.XmlDocument = Me.docxdoccache_
        If Me.docassembcache_ IsNot assemb Then
            xdoc = Nothing
            Dim file As String = Me.GetDocFile(assemb)
            If Not String.IsNullOrEmpty(file) Then
                xdoc = New System.Xml.XmlDocument()
                ' With no XmlResolver, Load does not fetch external resources such as DTDs or
                ' entities named by the file.
                xdoc.XmlResolver = Nothing
                Try
                    xdoc.Load(file)
                    Me.docassembcache_ = assemb
                    Me.docxdoccache_ = xdoc
                Catch
                    Return Nothing
                End Try
            End If
            If xdoc Is Nothing Then
                Return Nothing
            End If
        End If

        ' The member ID is placed into the XPath text between single quotes.
        Dim node As System.Xml.XmlNode = xdoc.SelectSingleNode("doc/members/member[@name='" & key & "']/summary")
        If node Is Nothing Then
            Return Nothing
        End If

        Dim summary As String = node.InnerText
        summary = Replace(summary, vbTab, " ")
        summary = Replace(summary, vbCr, " ")
        summary = Replace(summary, vbLf, " ")
        Dim length As Integer
        ' Each pass replaces non-overlapping pairs, so a run shrinks step by step: five spaces
        ' become three, then two, then one, and the loop ends when the length stops changing.
        Do
            length = Len(summary)
            summary = Replace(summary, "  ", " ")
        Loop While Len(summary) <> length
        Return Trim(summary)
    End Function

    ''' <summary>
    ''' Keeps FullName up to its first comma; a nested type's "+" becomes ".", as in the doc file.
    ''' </summary>
    Private Function GetDocTypeName(ByVal t As Type) As String
        Return Replace(Split(t.FullName, ",", 2)(0), "+", ".")
    End Function

    ''' <summary>
    ''' Returns the member's prototype, or Nothing when the factory rejects the member or the
    ''' filters for its kind reject it. &amp;H800 lets both static and instance members through, and
    ''' otherwise the member's static-ness must match &amp;H10000. needparams narrows the listing as
    ''' each case below shows.
    ''' </summary>
    Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal m As Reflection.MemberInfo, ByVal needparams As Boolean, ByVal t As Type, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
        Dim s As String = Nothing
        If Me.factoryimpl_.IsMemberAllowed(t, m) Then
            Select Case m.MemberType
                Case Reflection.MemberTypes.Constructor
                    ' A constructor prototype is built only when &H800 or &H10000 is set and
                    ' needparams is False.
                    If Not (((flags And &H800) = 0 AndAlso (flags And &H10000) = 0) OrElse needparams) Then
                        s = Me.GetPrototype(importdefs, DirectCast(m, Reflection.ConstructorInfo), flags, abbrev)
                    End If

                Case Reflection.MemberTypes.Event
                    Dim invoke As Reflection.MethodInfo = DirectCast(m, Reflection.EventInfo).EventHandlerType.GetMethod("Invoke")
                    Dim name As String = m.Name
                    ' When prefix has a dot, as in "Button1.Click", the handler is named
                    ' "Button1_Click", and with &H4000 it also gets " Handles Button1.Click".
                    Dim index As Integer = InStr(prefix, ".")
                    If index <> 0 Then
                        name = Replace(prefix, ".", "_")
                    End If
                    s = Me.GetPrototype(importdefs, name, invoke, flags, abbrev, extend)
                    If index <> 0 AndAlso (flags And &H4000) <> 0 Then
                        s = s & " Handles " & prefix
                    End If

                Case Reflection.MemberTypes.Method
                    Dim mi As Reflection.MethodInfo = DirectCast(m, Reflection.MethodInfo)
                    ' Rejects generic definitions, methods with the wrong static-ness (unless
                    ' &H800), hidden methods, and, under needparams, parameterless methods whose
                    ' return type is not an array.
                    If Not (mi.IsGenericMethodDefinition OrElse _
                            ((flags And &H800) = 0 AndAlso mi.IsStatic <> ((flags And &H10000) <> 0)) OrElse _
                            (needparams AndAlso mi.GetParameters().Length <= 0 AndAlso mi.ReturnType IsNot Nothing AndAlso Not mi.ReturnType.IsArray) OrElse _
                            Not Me.IsMethodVisible(mi, t)) Then
                        s = Me.GetPrototype(importdefs, m.Name, mi, flags, abbrev, extend)
                    End If

                Case Reflection.MemberTypes.Field
                    Dim fi As Reflection.FieldInfo = DirectCast(m, Reflection.FieldInfo)
                    ' A field passes when its static-ness fits and needparams is False, or
                    ' whenever its type is an array.
                    If Not ((((flags And &H800) = 0 AndAlso fi.IsStatic <> ((flags And &H10000) <> 0)) OrElse needparams) AndAlso Not fi.FieldType.IsArray) Then
                        s = Me.GetPrototype(importdefs, m.Name, fi, flags, abbrev)
                    End If

                Case Reflection.MemberTypes.Property
                    Dim pi As Reflection.PropertyInfo = DirectCast(m, Reflection.PropertyInfo)
                    Dim shared_ As Boolean = (pi.GetGetMethod() IsNot Nothing AndAlso pi.GetGetMethod().IsStatic) OrElse (pi.GetSetMethod() IsNot Nothing AndAlso pi.GetSetMethod().IsStatic)
                    ' A property passes when its static-ness fits (or &H800 is set) and needparams
                    ' is False, or whenever it has index parameters or an array type.
                    If (((flags And &H800) <> 0 OrElse shared_ = ((flags And &H10000) <> 0)) AndAlso Not needparams) OrElse (pi.GetIndexParameters().Length > 0 OrElse pi.PropertyType.IsArray) Then
                        s = Me.GetPrototype(importdefs, m.Name, pi, flags, abbrev)
                    End If
            End Select
        End If
        Return s
    End Function

    ''' <summary>
    ''' A constructor prototype is the type's short Name and its parameter list, with no return
    ''' type.
    ''' </summary>
    Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal c As Reflection.ConstructorInfo, ByVal flags As Integer, ByVal abbrev As Boolean) As String
        Dim sb As New Text.StringBuilder
        sb.Append(c.DeclaringType.Name)
        sb.Append(Me.GetPrototype(importdefs, c.GetParameters(), flags, abbrev, False))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The full form is "name As type"; abbrev leaves only the name.
    ''' </summary>
    Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal name As String, ByVal f As Reflection.FieldInfo, ByVal flags As Integer, ByVal abbrev As Boolean) As String
        Dim sb As New Text.StringBuilder
        sb.Append(name)
        If Not abbrev Then
            sb.Append(" As ")
            sb.Append(Me.factoryimpl_.AdjustedTypeName(f.FieldType, Nothing, importdefs, flags, True, True))
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The return type is appended only in full form and only for non-void methods.
    ''' </summary>
    Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal name As String, ByVal m As Reflection.MethodInfo, ByVal flags As Integer, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
        Dim sb As New Text.StringBuilder
        sb.Append(name)
        sb.Append(Me.GetPrototype(importdefs, m.GetParameters(), flags, abbrev, extend))
        If Not abbrev AndAlso m.ReturnType IsNot GetType(Void) Then
            sb.Append(" As ")
            sb.Append(Me.factoryimpl_.AdjustedTypeName(m.ReturnType, Nothing, importdefs, flags, True, True))
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Index parameters are listed only when present, so a plain property shows no parentheses.
    ''' </summary>
    Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal name As String, ByVal p As Reflection.PropertyInfo, ByVal flags As Integer, ByVal abbrev As Boolean) As String
        Dim sb As New Text.StringBuilder
        sb.Append(name)
        If p.GetIndexParameters() IsNot Nothing AndAlso p.GetIndexParameters().Length > 0 Then
            sb.Append(Me.GetPrototype(importdefs, p.GetIndexParameters(), flags, abbrev, False))
        End If
        If Not abbrev Then
            sb.Append(" As " & Me.factoryimpl_.AdjustedTypeName(p.PropertyType, Nothing, importdefs, flags, True, True))
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The full form writes "Optional ByRef name As type" items separated by ", ". The abbrev form
    ''' writes only types separated by "," and omits the parentheses when there are no parameters.
    ''' With extend, the first non-return parameter, which is the extension receiver, is left out.
    ''' For example, abbrev over two parameters gives "(type1,type2)", while full form over none
    ''' gives "()".
    ''' </summary>
    Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal ps As Reflection.ParameterInfo(), ByVal flags As Integer, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
        Dim sb As New Text.StringBuilder
        Dim sep As String = ""
        If Not abbrev OrElse ps.Length > 0 Then
            sb.Append("(")
        End If
        For Each pi As Reflection.ParameterInfo In ps
            ' Return-value parameter entries are skipped, so they neither print nor consume the
            ' extend skip.
            If Not pi.IsRetval Then
                If extend Then
                    extend = False
                Else
                    sb.Append(sep)
                    If Not abbrev Then
                        If pi.IsOptional Then
                            sb.Append("Optional ")
                        End If
                        If pi.ParameterType.IsByRef Then
                            sb.Append("ByRef ")
                        Else
                            sb.Append("ByVal ")
                        End If
                        sb.Append(pi.Name)
                        sb.Append(" As ")
                    End If
                    sb.Append(Me.factoryimpl_.AdjustedTypeName(pi.ParameterType, Nothing, importdefs, flags, Not abbrev, True))
                    If Not abbrev Then
                        sep = ", "
                    Else
                        sep = ","
                    End If
                End If
            End If
        Next
        If Not abbrev OrElse ps.Length > 0 Then
            sb.Append(")")
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Hides special-name methods, such as property and event accessors and operators, and on
    ''' _Debug also the four methods every type inherits from Object.
    ''' </summary>
    Private Function IsMethodVisible(ByVal m As Reflection.MethodInfo, ByVal t As Type) As Boolean
        If t Is GetType(_Debug) Then
            Select Case m.Name
                Case "GetType", "Equals", "GetHashCode", "ToString"
                    Return False
            End Select
        End If
        Return Not m.IsSpecialName
    End Function

    ''' <summary>
    ''' Adds the assemblies that define Integer, Uri, Enumerable and XmlAttribute, plus the WPF ones
    ''' when asked, to list 0 unless they are already there. syscount_ is then set to list 0's full
    ''' length, so a later system clear keeps all of them.
    ''' </summary>
    Public Sub AddSystemAssemblies(ByVal UseWPF As Boolean)
        Dim list As New List(Of Reflection.Assembly)
        list.Add(GetType(Integer).Assembly)
        list.Add(GetType(System.Uri).Assembly)
        list.Add(GetType(System.Linq.Enumerable).Assembly)
        list.Add(GetType(System.Xml.XmlAttribute).Assembly)
        If UseWPF Then
            AddWPFAssemblies(list)
        End If

        For Each assemb As Reflection.Assembly In list
            ' Presence is tested by object identity against list 0 only, so calling this twice
            ' adds nothing new.
            If Not Me.references_(0).Any(Function(item) item.assemb Is assemb) Then
                Dim entry As New Reference()
                entry.assemb = assemb
                entry.reference = assemb.ToString()
                Me.references_(0).Add(entry)
            End If
        Next

        Me.syscount_ = Me.references_(0).Count
    End Sub

    ''' <summary>
    ''' Kept apart from AddSystemAssemblies: a runtime without WPF can't load a method that names
    ''' its types.
    ''' </summary>
    Private Sub AddWPFAssemblies(ByVal list As List(Of Reflection.Assembly))
        list.Add(GetType(System.Windows.Point).Assembly)
        list.Add(GetType(System.Windows.Window).Assembly)
        list.Add(GetType(System.Windows.Input.CommandBinding).Assembly)
        list.Add(GetType(System.Xaml.XamlException).Assembly)
        list.Add(GetType(System.Windows.Forms.Integration.ElementHost).Assembly)
    End Sub

    ''' <summary>
    ''' Moves this context between parents: it leaves the old parent's child list and joins the new
    ''' one's, so later cache clears from the new parent reach it. Passing Nothing detaches it.
    ''' </summary>
    Public Sub AttachParent(ByVal ParentContextImpl As NetContextImpl)
        If Me.parentcontextimpl_ IsNot Nothing Then
            Me.parentcontextimpl_.childcontextimpls_.Remove(Me)
        End If
        Me.parentcontextimpl_ = ParentContextImpl
        If Me.parentcontextimpl_ IsNot Nothing Then
            Me.parentcontextimpl_.childcontextimpls_.Add(Me)
        End If
    End Sub

    ''' <summary>
    ''' True when a loaded reference outside the GAC exists below the dynamic tail. AddAssembly
    ''' compares this value before and after a change to decide whether to hook AssemblyResolve.
    ''' </summary>
    Private Function AnyPathBasedAssemblies() As Boolean
        For i As Integer = 0 To 1

            Dim count As Integer = Me.references_(i).Count
            If i = 1 AndAlso Me.firstdyn_ < count Then
                count = Me.firstdyn_
            End If

            For idx As Integer = 0 To count - 1
                Dim assemb As Reflection.Assembly = Me.references_(i)(idx).assemb
                If assemb IsNot Nothing AndAlso Not assemb.GlobalAssemblyCache Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' The boxed value decides the action: a String adds a reference by name only, an Assembly adds
    ''' a loaded reference, and anything else clears. User chooses list 0, list 1, or 2 for the
    ''' dynamic tail of list 1. The result is True when an add went into an empty list, when a user
    ''' clear found entries, or when a system clear with syscount_ at zero found entries. Every path
    ''' except the two early False returns clears caches and re-syncs the resolve handler.
    ''' </summary>
    Public Function AddAssembly(ByVal Sys As Short, ByVal User As Short, ByVal boximpl As NetBoxImpl) As Boolean
        Dim changed As Boolean
        Dim value As Object = NetBoxImpl.Value(boximpl)
        Dim entry As New Reference()
        entry.assemb = TryCast(value, Reflection.Assembly)
        entry.reference = TryCast(value, String)
        Dim waspathbased As Boolean = Me.AnyPathBasedAssemblies()

        If entry.reference IsNot Nothing Then
            ' A dynamic reference string (User=2) starts or joins the dynamic tail of the user list.
            If User = 2 AndAlso Me.firstdyn_ = Integer.MaxValue Then Me.firstdyn_ = Me.references_(1).Count
            If User = 2 Then User = 1
            changed = (Me.references_(User).Count = 0)
            Me.references_(User).Add(entry)
        ElseIf entry.assemb IsNot Nothing Then
            ' An Assembly whose full name starts with "System, " is not taken into the user list,
            ' and the call returns before any cache clear.
            If User = 1 AndAlso Left(entry.assemb.FullName, 8) = "System, " Then
                Return False
            End If

            ' Dynamic adds skip the duplicate check. Other adds are refused when FindAssembly sees
            ' the same object or full name here or in an ancestor.
            If User = 2 Then
                User = 1
                If Me.firstdyn_ = Integer.MaxValue Then
                    Me.firstdyn_ = Me.references_(1).Count
                End If
            ElseIf Me.FindAssembly(entry.assemb) Then
                Return False
            End If

            changed = (Me.references_(User).Count = 0)
            Me.references_(User).Add(entry)
            ' A Sys=1 add to list 0 raises syscount_, so the entry survives later system clears.
            If User = 0 AndAlso Sys = 1 Then
                Me.syscount_ += 1
            End If
        Else
            ' A Sys=1 system clear first zeroes syscount_, so the loop below then removes every
            ' entry in list 0.
            If User = 0 AndAlso Sys = 1 Then
                Me.syscount_ = 0
            End If

            ' A dynamic clear cuts list 1 back to firstdyn_ and ends the tail. For example,
            ' firstdyn_ = 2 with 5 entries leaves 2 entries.
            If User = 2 Then
                If Me.firstdyn_ <> Integer.MaxValue Then
                    While Me.references_(1).Count > Me.firstdyn_
                        Me.references_(1).RemoveAt(Me.references_(1).Count - 1)
                    End While
                    Me.firstdyn_ = Integer.MaxValue
                End If
            ElseIf User = 1 Then
                changed = (Me.references_(User).Count > 0)
                Me.references_(User).Clear()
                Me.firstdyn_ = Integer.MaxValue
            Else
                changed = (Me.syscount_ = 0 AndAlso Me.references_(0).Count > 0)
                ' Removes only the entries after the protected head: with syscount_ = 4 and 6
                ' entries, 4 remain.
                While Me.references_(0).Count > Me.syscount_
                    Me.references_(0).RemoveAt(Me.references_(0).Count - 1)
                End While
            End If
        End If

        Me.ClearCaches()

        Dim ispathbased As Boolean = Me.AnyPathBasedAssemblies()
        ' The handler is added when path-based references appear and removed when they disappear,
        ' so adds and removes stay paired for this context.
        If ispathbased <> waspathbased Then
            If ispathbased Then
                AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Me.ResolveAssembly
            Else
                RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Me.ResolveAssembly
            End If
        End If

        Return changed
    End Function

    ''' <summary>
    ''' An empty prefix clears this context's imports and the merged-import slots here and below.
    ''' "*" changes no imports. Any other prefix is appended. Caches are cleared first in every
    ''' case, and the result is always True.
    ''' </summary>
    Public Function AddImport(ByVal Prefix As String) As Boolean
        Me.ClearCaches()
        If String.IsNullOrEmpty(Prefix) Then
            Me.importdefs_.Clear()
            Me.ClearImportsDefsCache()
        ElseIf Prefix <> "*" Then
            Me.importdefs_.Add(Prefix)
        End If
        Return True
    End Function

    ''' <summary>
    ''' From 1-based position first, returns the position of the next comma at depth 0 or of the ")"
    ''' that closes the enclosing list, ignoring text inside double quotes; returns 0 when neither
    ''' is found. In "X(Of A, B)" from position 6, it returns 7 for the comma, and from 8 it returns
    ''' 10 for the closing ")".
    ''' </summary>
    Private Shared Function FindSep(ByVal first As Integer, ByVal s As String) As Integer
        Dim inquote As Boolean = False
        Dim level As Integer = 0
        For i As Integer = first To Len(s)
            Select Case Mid(s, i, 1)
                Case """"
                    inquote = Not inquote

                Case "("
                    If Not inquote Then
                        level += 1
                    End If

                Case ")"
                    If Not inquote Then
                        If level = 0 Then
                            Return i
                        End If
                        level -= 1
                    End If

                Case ","
                    If Not inquote AndAlso level = 0 Then
                        Return i
                    End If
            End Select
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Two entries count as the same assembly when they are the same object or have equal full
    ''' names. Ancestors are checked as well, so an assembly a parent already has is not added to a
    ''' child.
    ''' </summary>
    Private Function FindAssembly(ByVal assemb As Reflection.Assembly) As Boolean
        For i As Integer = 0 To 1
            For Each entry As Reference In Me.references_(i)
                Dim assemb2 As Reflection.Assembly = entry.assemb
                If assemb2 IsNot Nothing Then
                    If assemb2 Is assemb OrElse assemb2.FullName = assemb.FullName Then
                        Return True
                    End If
                End If
            Next
        Next
        If Me.parentcontextimpl_ IsNot Nothing Then
            Return Me.parentcontextimpl_.FindAssembly(assemb)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Resolves a name for the rewriting code, trying in order: the reference search (where
    ''' ambiguity returns Nothing at once), the factory's VBAlias, _Debug and _TypeProxy names from
    ''' this assembly, and finally a proxy type from the factory. A name not ending "]]" whose last
    ''' "[" starts an array suffix becomes an array of the proxy type for the part before it.
    ''' </summary>
    Private Function FindTypeNoCache_(ByRef Prefix As String, ByVal ImportPrefixs As List(Of String), ByVal lookup As Boolean, ByRef proxyindex As Integer) As Type
        Dim t As Type = Nothing
        Me.FindTypeNoCache(Prefix, ImportPrefixs, t)
        If t Is GetType(_AmbiguousType) Then
            Return Nothing
        End If

        If t IsNot Nothing Then
            Return t
        End If

        t = Me.factoryimpl_.VBAlias(Prefix)
        If t IsNot Nothing Then
            Return t
        End If

        If Prefix = "FendaLin.Basic._Debug" OrElse Prefix.StartsWith("FendaLin.Basic._TypeProxy") Then
            Return NetContextImpl.thisassembly_.GetType(Prefix)
        End If

        Dim index As Integer = -1
        ' A name ending "]]" carries bracketed, assembly-qualified generic arguments, so its last
        ' "[" does not start an array suffix.
        If Not Prefix.EndsWith("]]") Then
            index = Prefix.LastIndexOf("["c)
        End If

        If index < 0 Then
            Return Me.factoryimpl_.GetProxyType(Prefix, lookup, proxyindex)
        End If

        Dim basename As String = Prefix.Substring(0, index)
        t = Me.factoryimpl_.GetProxyType(basename, True, proxyindex)
        ' rank counts the characters after "[": "Foo[]" gives 5 - 3 - 1 = 1 and "Foo[,]" gives 2.
        ' Rank 1 uses MakeArrayType() because MakeArrayType(1) makes a multidimensional array of
        ' rank 1, not a vector.
        Dim rank As Integer = Prefix.Length - index - 1
        Return If(rank = 1, t.MakeArrayType(), t.MakeArrayType(rank))
    End Function

    ''' <summary>
    ''' Allowed exported types are cached per assembly on first use; entries left Nothing by a
    ''' partial load are dropped.
    ''' </summary>
    Private Function GetAllowedTypes(ByVal assemb As Reflection.Assembly) As Type()
        Dim types As Type() = Nothing
        If Not Me.allowedtypecache_.TryGetValue(assemb, types) Then
            Dim list As New List(Of Type)
            For Each t As Type In NetContextImpl.SafeGetTypes(assemb)
                If t IsNot Nothing AndAlso Me.factoryimpl_.IsTypeAllowed(t) Then
                    list.Add(t)
                End If
            Next
            types = list.ToArray()
            Me.allowedtypecache_.Add(assemb, types)
        End If
        Return types
    End Function

    ''' <summary>
    ''' Returns the exported types. On ReflectionTypeLoadException it returns the loadable ones,
    ''' where failed slots are Nothing; on any other failure it returns an empty array, so one bad
    ''' assembly does not end a scan.
    ''' </summary>
    Private Shared Function SafeGetTypes(ByVal assemb As Reflection.Assembly) As Type()
        Try
            Return assemb.GetExportedTypes()
        Catch ex As Reflection.ReflectionTypeLoadException
            Return ex.Types
        Catch
            Return New Type() {}
        End Try
    End Function

    ''' <summary>
    ''' Tabs become spaces before trimming, so a tab-indented argument trims like a space-indented
    ''' one.
    ''' </summary>
    Private Shared Function TrimTab(ByVal s As String) As String
        Return Trim(Replace(s, vbTab, " "))
    End Function

    ''' <summary>
    ''' A fresh proxy counter and lookup False are used, since callers here only need the rewritten
    ''' name.
    ''' </summary>
    Private Sub AdjustToNetTypeName(ByRef prefix As String, ByVal importprefixs As List(Of String))
        Dim proxyindex As Integer = 0
        Me.AdjustToNetTypeName_(prefix, importprefixs, False, proxyindex)
    End Sub

    ''' <summary>
    ''' Rewrites a script type name into a CLR type name in place. Input that cannot be parsed ends
    ''' the rewrite where it stands. There are three forms. A plain name is replaced by its resolved
    ''' FullName. Each "$FendaLin(name=...)" marker is replaced by the assembly-qualified name of the
    ''' proxy type for name, or of Object when there is none. A name with "(Of ...)" becomes the
    ''' backtick form with bracketed, assembly-qualified arguments.
    ''' </summary>
    Private Sub AdjustToNetTypeName_(ByRef prefix As String, ByVal importprefixs As List(Of String), ByVal lookup As Boolean, ByRef proxyindex As Integer)
        Dim index As Integer = InStr(prefix, "(Of ")
        If index = 0 Then
            index = InStr(prefix, "$FendaLin(")
            If index = 0 Then
                If Not String.IsNullOrEmpty(prefix) Then
                    Dim t As Type = Me.FindTypeNoCache_(prefix, importprefixs, lookup, proxyindex)
                    If t IsNot Nothing Then
                        prefix = t.FullName
                    End If
                End If
            Else
                ' Each pass rewrites the first remaining marker and searches again from the start,
                ' so markers are replaced left to right, each taking the next proxy index.
                Do
                    Dim closeindex As Integer = InStr(index, prefix, ")")
                    If closeindex = 0 Then
                        Return
                    End If

                    Dim eqindex As Integer = InStr(index, prefix, "=")
                    If eqindex = 0 OrElse eqindex > closeindex Then
                        Return
                    End If

                    ' 10 is the length of "$FendaLin("; the proxy name is the text between it and
                    ' "=".
                    Dim proxyname As String = Mid(prefix, index + 10, eqindex - index - 10)
                    Dim proxytype As Type = Me.factoryimpl_.GetProxyType(proxyname, lookup, proxyindex)
                    prefix = Left(prefix, index - 1) & If(proxytype, GetType(Object)).AssemblyQualifiedName & Mid(prefix, closeindex + 1)
                    index = InStr(prefix, "$FendaLin(")
                Loop While index <> 0
            End If
        Else
            ' Builds the backtick form one argument at a time. For "X(Of A, B)", index is 2 and
            ' first is 6; FindSep gives 7 and then 10, so the arguments "A" and "B" are read,
            ' count is 2, and the result is "X`2[[<A's name>],[<B's name>]]".
            Dim count As Integer = 0
            Dim first As Integer = index + 4
            Dim args As String = ""
            Do
                Dim sep As Integer = FindSep(first, prefix)
                If sep = 0 Then
                    Return
                End If

                Dim arg As String = TrimTab(Mid(prefix, first, sep - first))
                Dim last As Boolean = Mid(prefix, sep, 1) = ")"
                ' Each argument is first rewritten recursively, so nested "(Of ...)" forms and
                ' markers become CLR names before the lookup. An argument that still fails to
                ' resolve becomes Object.
                Me.AdjustToNetTypeName_(arg, importprefixs, True, proxyindex)
                Dim argtype As Type = Me.FindTypeNoCache_(arg, importprefixs, True, proxyindex)
                args = args & "[" & If(argtype, GetType(Object)).AssemblyQualifiedName & "]"
                count += 1
                first = sep + 1
                If last Then
                    Exit Do
                End If
                args &= ","
            Loop

            ' Text after the closing ")" is kept with its dots turned into "+", so "Outer(Of
            ' T).Inner" becomes "Outer`1+Inner" followed by the bracketed arguments. The base name
            ' before "(Of" is not resolved here.
            prefix = TrimTab(Left(prefix, index - 1)) & "`" & count & Replace(TrimTab(Mid(prefix, first)), ".", "+") & "[" & args & "]"
        End If
    End Sub

    ''' <summary>
    ''' Answers a query encoded in Flags and Prefix as text, with the operation in the low five
    ''' bits. &amp;H8000 starts from a fresh ImportDefs("", True) instead of the merged imports with
    ''' defaults. Operation 5 with a leading ":" and operation 10 with a "|" are answered directly,
    ''' and 14 returns the import text. All other cases rewrite Prefix and then use BuildNetNames or
    ''' a single type lookup.
    ''' </summary>
    Public Function NetNames(ByVal Flags As Integer, ByVal Prefix As String) As String
        Dim importdefs As ImportDefs = Nothing
        If (Flags And &H8000) <> 0 Then
            importdefs = New ImportDefs("", True)
        Else
            importdefs = Me.AllImportDefs(True)
        End If

        Dim describe As Boolean = False
        Dim operation As Integer = Flags And &H1F

        ' The first line is a "type:member" name whose type part is empty, and the second line's
        ' text builds the ImportDefs. With the type part empty, FindMember compares each import
        ' itself against the adjusted type names.
        If operation = 5 AndAlso Left(Prefix, 1) = ":" Then
            Dim lines As String() = Split(Prefix, vbCrLf, 2)
            If lines.Length <> 2 Then
                Return ""
            End If

            importdefs = New ImportDefs(lines(1), False)
            Dim t As Type = Me.FindMember(lines(0), importdefs.Imps)
            If t Is Nothing OrElse t Is GetType(_AmbiguousType) Then
                Return ""
            End If

            Dim name As String
            ' &H2000 returns the assembly-qualified name. Otherwise &H4000 turns off both
            ' adjustment switches of AdjustedTypeName. The kind tag is appended in either case.
            If (Flags And &H2000) <> 0 Then
                name = t.AssemblyQualifiedName
            Else
                Dim noadjust As Boolean = (Flags And &H4000) <> 0
                name = Me.factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, Flags, Not noadjust, Not noadjust)
            End If
            Return name & Me.GetNetTypeKind(t)

        ElseIf operation = 10 AndAlso InStr(Prefix, "|") <> 0 Then
            Dim index As Integer = InStr(Prefix, "|")
            Dim typename As String = Left(Prefix, index - 1)
            Dim t As Type = Nothing
            Me.FindTypeNoCache(typename, importdefs.Imps, t)
            If t Is Nothing OrElse t Is GetType(_AmbiguousType) Then
                Return ""
            End If

            Dim tmpimportdefs As New ImportDefs("", False)
            Dim full As Boolean = (Flags And &H4000) = 0
            typename = Me.factoryimpl_.AdjustedTypeName(t, Nothing, tmpimportdefs, Flags, full, True)
            Dim symbolname As String = typename
            index = symbolname.LastIndexOf("."c)
            If index <> -1 Then
                symbolname = symbolname.Substring(index + 1)
            End If

            Dim sb As New Text.StringBuilder
            sb.AppendLine()
            ' A class with no public instance constructors, such as a C# static class, is reported
            ' as Module. Delegates are tested before that, and types that are neither class, enum
            ' nor structure stay Interface.
            Dim kind As String = "Interface"
            If t.IsEnum Then
                kind = "Enum"
            ElseIf t.IsClass Then
                If NetTypeImpl.IsDelegate(t) Then
                    kind = "Delegate"
                ElseIf t.GetConstructors().Length = 0 Then
                    kind = "Module"
                Else
                    kind = "Class"
                End If
            ElseIf t.IsValueType Then
                kind = "Structure"
            End If
            sb.AppendLine("symbol_kind=" & kind)
            sb.AppendLine("symbol_name=" & symbolname)
            sb.AppendLine("type_name=" & typename)
            sb.AppendLine("assembly_name=" & t.Assembly.FullName)

            ' &H80000000 is the sign bit of Flags, so a negative Flags value leaves out the member
            ' lines.
            If (Flags And &H80000000) = 0 Then
                If t.IsEnum Then
                    Dim underlying As String = "Integer"
                    ' GetTypeCode on an enum type reports its underlying integer type, which is
                    ' mapped to a VB keyword; an unmatched code keeps "Integer".
                    Select Case Type.GetTypeCode(t.UnderlyingSystemType)
                        Case TypeCode.Byte
                            underlying = "Byte"
                        Case TypeCode.SByte
                            underlying = "SByte"
                        Case TypeCode.Int16
                            underlying = "Short"
                        Case TypeCode.UInt16
                            underlying = "UShort"
                        Case TypeCode.Int32
                            underlying = "Integer"
                        Case TypeCode.UInt32
                            underlying = "UInteger"
                        Case TypeCode.Int64
                            underlying = "Long"
                        Case TypeCode.UInt64
                            underlying = "ULong"
                    End Select

                    For Each membername As String In [Enum].GetNames(t)
                        sb.AppendLine("*members=" & membername & " As " & underlying)
                    Next
                Else
                    ' Separate builders make the output list constructors, then fields, properties
                    ' and methods, then events, whatever order GetMembers returns them in.
                    Dim ctors As New Text.StringBuilder
                    Dim members As New Text.StringBuilder
                    Dim events As New Text.StringBuilder
                    For Each mi As Reflection.MemberInfo In t.GetMembers()
                        Select Case mi.MemberType
                            Case Reflection.MemberTypes.Constructor
                                Dim ci As Reflection.ConstructorInfo = DirectCast(mi, Reflection.ConstructorInfo)
                                If Not ci.IsPublic Then
                                    Continue For
                                End If
                                ctors.AppendLine("*constructors=" & Me.GetPrototype(importdefs, ci, Flags, False))

                            Case Reflection.MemberTypes.Field
                                Dim fi As Reflection.FieldInfo = DirectCast(mi, Reflection.FieldInfo)
                                If Not fi.IsPublic Then
                                    Continue For
                                End If
                                ' "Shared " is written only for static members of a type not
                                ' reported as Module, so a module's members read as plain
                                ' declarations.
                                Dim sharedtext As String = If((kind = "Module") Or Not fi.IsStatic, "", "Shared ")
                                members.AppendLine("*members=" & sharedtext & Me.GetPrototype(importdefs, fi.Name, fi, Flags, False))

                            Case Reflection.MemberTypes.Property
                                Dim pi As Reflection.PropertyInfo = DirectCast(mi, Reflection.PropertyInfo)
                                If pi.IsSpecialName Then
                                    Continue For
                                End If
                                Dim sharedtext As String = ""
                                If kind <> "Module" Then
                                    ' The static-ness of a property is taken from its getter, or
                                    ' from its setter when there is no getter.
                                    Dim accessor As Reflection.MethodInfo = pi.GetGetMethod()
                                    If accessor Is Nothing Then
                                        accessor = pi.GetSetMethod()
                                    End If
                                    If accessor IsNot Nothing AndAlso accessor.IsStatic Then
                                        sharedtext = "Shared "
                                    End If
                                End If
                                If (pi.GetGetMethod() Is Nothing OrElse Not pi.GetGetMethod().IsPublic) AndAlso (pi.GetSetMethod() Is Nothing OrElse Not pi.GetSetMethod().IsPublic) Then
                                    Continue For
                                End If
                                members.AppendLine("*members=" & sharedtext & Me.GetPrototype(importdefs, pi.Name, pi, Flags, False))

                            Case Reflection.MemberTypes.Method
                                Dim mi2 As Reflection.MethodInfo = DirectCast(mi, Reflection.MethodInfo)
                                If Not mi2.IsPublic OrElse mi2.IsSpecialName Then
                                    Continue For
                                End If
                                Dim sharedtext As String = If((kind = "Module") Or Not mi2.IsStatic, "", "Shared ")
                                members.AppendLine("*members=" & sharedtext & Me.GetPrototype(importdefs, mi2.Name, mi2, Flags, False, False))

                            Case Reflection.MemberTypes.Event
                                Dim ei As Reflection.EventInfo = DirectCast(mi, Reflection.EventInfo)
                                If Not ei.IsSpecialName Then
                                    ' An event is shown as the prototype of its handler delegate's
                                    ' Invoke method, under the event's name.
                                    Dim invoke As Reflection.MethodInfo = ei.EventHandlerType.GetMethod("Invoke")
                                    Dim sharedtext As String = If((kind = "Module") Or Not invoke.IsStatic, "", "Shared ")
                                    events.AppendLine("*events=" & sharedtext & Me.GetPrototype(importdefs, ei.Name, invoke, Flags, False, False))
                                End If
                        End Select
                    Next
                    sb.Append(ctors)
                    sb.Append(members)
                    sb.Append(events)
                End If
            End If
            Return sb.ToString()

        ElseIf operation = 14 Then
            Return importdefs.ToString()

        Else
            ' Operation 12 also writes the describe header and line prefixes. Except for
            ' operations 1 and 2 and the exact flags &H4002, Prefix is first rewritten to a CLR
            ' name. For other non-member operations except 9 with a non-empty Prefix, the
            ' rewritten type becomes the only import. Prefix becomes the part after "|", or empty.
            ' For example, "List(Of Integer)|Add" imports the rewritten List name and lists "Add".
            If operation = 12 Then
                describe = True
            End If

            Dim proxyindex As Integer = 0
            Dim memberlookup As Boolean = (Flags And &H1F) = 5
            If (Flags And &H1F) <> 2 AndAlso (Flags And &H1F) <> 1 AndAlso Flags <> &H4002 Then
                If Not memberlookup AndAlso Not String.IsNullOrEmpty(Prefix) AndAlso (Flags And &H1F) <> 9 Then
                    Dim imp As String = ""
                    Dim index As Integer = InStr(Prefix, "|")
                    If index = 0 Then
                        ' A name ending in "*" is left as written, so BuildNetNames can match it
                        ' as a generic type of any arity.
                        If Not Prefix.EndsWith("*") Then
                            Me.AdjustToNetTypeName_(Prefix, importdefs.Imps, False, proxyindex)
                        End If
                        imp = Prefix
                        Prefix = ""
                    Else
                        Dim typename As String = Left(Prefix, index - 1)
                        Me.AdjustToNetTypeName_(typename, importdefs.Imps, True, proxyindex)
                        Prefix = Mid(Prefix, index + 1)
                        imp = typename
                    End If
                    importdefs = New ImportDefs(imp, True)
                Else
                    Me.AdjustToNetTypeName_(Prefix, importdefs.Imps, False, proxyindex)
                End If
            End If

            Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If memberlookup Then
                ' With &H1000000, "Type|proto" asks for documentation, and membername is proto up
                ' to its first "(" or space. For "Substring(Int32)", IndexOfAny gives 9, index
                ' becomes 10, and membername is "Substring".
                Dim dodoc As Boolean = (Flags And &H1000000) <> 0
                Dim membername As String = Nothing
                Dim memberproto As String = Nothing
                If dodoc Then
                    Dim index As Integer = InStr(Prefix, "|")
                    If index <> 0 Then
                        memberproto = Mid(Prefix, index + 1)
                        Prefix = Left(Prefix, index - 1)
                        ' Adding 1 turns the zero-based result into a 1-based position, so 0 still
                        ' means that neither character was found.
                        index = memberproto.IndexOfAny(New Char() {"("c, " "c}) + 1
                        If index <> 0 Then
                            membername = Left(memberproto, index - 1)
                        Else
                            membername = memberproto
                        End If
                    End If
                End If

                Dim t As Type = Me.FindTypeNoCache_(Prefix, importdefs.Imps, False, proxyindex)
                If t Is Nothing Then
                    Return ""
                End If

                If dodoc Then
                    ' Without a member part, the type's own summary is returned under a "T:" key.
                    If membername Is Nothing Then
                        Return Me.GetDocSummary(t.Assembly, "T:" & Me.GetDocTypeName(t))
                    End If

                    ' Walks from t up through its base types and returns the summary of the first
                    ' member named membername whose full prototype equals memberproto. That
                    ' prototype is built with &H800, so static and instance members both qualify,
                    ' and with extend set for extension methods. No match gives "".
                    Do
                        For Each mi As Reflection.MemberInfo In t.GetMember(membername)
                            If Me.GetPrototype(importdefs, &H800, "", mi, False, t, False, mi.IsDefined(GetType(Runtime.CompilerServices.ExtensionAttribute), False)) = memberproto Then
                                Return Me.GetDocSummary(mi, t)
                            End If
                        Next
                        t = t.BaseType
                    Loop While t IsNot Nothing
                    Return ""
                End If

                Dim name As String
                If (Flags And &H2000) <> 0 Then
                    name = t.AssemblyQualifiedName
                Else
                    Dim noadjust As Boolean = (Flags And &H4000) <> 0
                    name = Me.factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, Flags, Not noadjust, Not noadjust)
                End If
                Return name & Me.GetNetTypeKind(t)
            Else
                Dim op As Integer = Flags And &H1F
                ' Operation 2 without &H4000 folds a non-empty Prefix into a new ImportDefs and
                ' clears it, so types are listed under that prefix.
                If op = 2 AndAlso (Flags And &H4000) = 0 AndAlso Not String.IsNullOrEmpty(Prefix) Then
                    importdefs = New ImportDefs(importdefs, Prefix)
                    Prefix = ""
                End If

                ' Names are adjusted against the merged imports with defaults, unless &H8000 asks
                ' for a fresh ImportDefs.
                Dim allimportdefs As ImportDefs = If((Flags And &H8000) = 0, Me.AllImportDefs(True), New ImportDefs("", True))
                ' Parents are asked only while no string result has come back. dict is shared by
                ' all of them, so an entry added by a nearer context keeps its first value.
                Dim result As String = Me.BuildNetNames(Flags, Prefix, importdefs.Imps, allimportdefs, dict)
                Dim contextimpl As NetContextImpl = Me.parentcontextimpl_
                While result Is Nothing AndAlso contextimpl IsNot Nothing
                    result = contextimpl.BuildNetNames(Flags, Prefix, importdefs.Imps, allimportdefs, dict)
                    contextimpl = contextimpl.parentcontextimpl_
                End While

                If result IsNot Nothing Then
                    Return result
                End If

                Dim sb As New Text.StringBuilder
                If dict.Count > 0 Then
                    ' With &H1000, the longest "import." that the first key starts with is cut
                    ' from every key. For import "System", imp2 is "System." (7 characters) and
                    ' start is 8, so "System.String H" is written as "String H".
                    If (Flags And &H1000) <> 0 Then
                        Dim firstkey As String = ""
                        For Each key As String In dict.Keys
                            firstkey = key
                            Exit For
                        Next

                        Dim start As Integer = 1
                        For Each imp As String In importdefs.Imps
                            Dim imp2 As String = imp & "."
                            Dim len2 As Integer = Len(imp2)
                            If len2 > start AndAlso StrComp(imp2, Left(firstkey, len2), CompareMethod.Text) = 0 Then
                                start = len2 + 1
                            End If
                        Next

                        For Each key As String In dict.Keys
                            sb.AppendLine(Mid(key, start))
                        Next
                    Else
                        ' The describe header gives symbol_kind, then symbol_name as the first key
                        ' up to its first space or "(", and type_name from the first key's value
                        ' when one was recorded.
                        If describe Then
                            sb.AppendLine()
                            If Prefix.EndsWith("*") Then
                                sb.AppendLine("symbol_kind=Type")
                            ElseIf (Flags And &H40000) = 0 Then
                                sb.AppendLine("symbol_kind=Method")
                            Else
                                sb.AppendLine("symbol_kind=Event")
                            End If

                            Dim typename As String = Nothing
                            Dim symbolname As String = Nothing
                            For Each key As String In dict.Keys
                                If typename Is Nothing Then
                                    typename = dict(key)
                                End If
                                If symbolname Is Nothing Then
                                    Dim index As Integer = key.IndexOfAny(New Char() {" "c, "("c})
                                    If index <> -1 Then
                                        symbolname = Left(key, index)
                                    Else
                                        symbolname = key
                                    End If
                                    Exit For
                                End If
                            Next

                            sb.AppendLine("symbol_name=" & symbolname)
                            If typename IsNot Nothing Then
                                sb.AppendLine("type_name=" & typename)
                            End If
                        End If

                        ' Keys are written unless the sign bit is set and Prefix is empty. In
                        ' describe mode each key is prefixed with "*events=" or "*members=".
                        If (Flags And &H80000000) = 0 OrElse Not String.IsNullOrEmpty(Prefix) Then
                            For Each key As String In dict.Keys
                                If describe Then
                                    If (Flags And &H40000) <> 0 Then
                                        sb.Append("*events=")
                                    Else
                                        sb.Append("*members=")
                                    End If
                                End If
                                sb.AppendLine(key)
                            Next
                        End If
                    End If
                End If
                Return sb.ToString()
            End If
        End If
    End Function

    ''' <summary>
    ''' Names containing ":" go through FindMember, plain names through FindType, and names with
    ''' proxy markers are rewritten first. Matches is set to 0 when nothing is found, 2 on ambiguity
    ''' and 1 for a unique type, and only a unique type is turned into a NetTypeImpl with the
    ''' collected proxy ids.
    ''' </summary>
    Public Function ResolveNetTypeImpl(ByVal Name As String, ByRef Matches As Integer) As NetTypeImpl
        Matches = 0
        If String.IsNullOrEmpty(Name) Then
            Return Nothing
        End If

        Dim t As Type = Nothing
        Dim proxyids As Integer() = Nothing
        If InStr(Name, ":") <> 0 Then
            t = Me.FindMember(Name)
        ElseIf Not Name.Contains("$FendaLin(") Then
            t = Me.FindType(Name)
        Else
            Dim ids As New List(Of Integer)
            Dim proxyindex As Integer = 0
            Dim typename As String = Name
            Do
                ' Each "$FendaLin(name=id)" marker is replaced by the next proxy type in order. Its
                ' id must parse as an integer, and ids are collected in marker order and passed to
                ' FindOrCreateNetTypeImpl.
                Dim index As Integer = InStr(typename, "$FendaLin(")
                If index = 0 Then
                    Exit Do
                End If

                Dim closeindex As Integer = InStr(index, typename, ")")
                If closeindex = 0 OrElse closeindex < index Then
                    Return Nothing
                End If

                ' Starting at index + 9 puts the marker's opening parenthesis first, so proxy
                ' reads "(name=id", and only the text after "=" is parsed as the id.
                Dim proxy As String = Mid(typename, index + 9, closeindex - index - 9)
                Dim eqindex As Integer = InStr(proxy, "=")
                If eqindex = 0 Then
                    Return Nothing
                End If

                Dim id As Integer = 0
                If Not Integer.TryParse(Mid(proxy, eqindex + 1), id) Then
                    Return Nothing
                End If

                Dim proxytype As Type = _TypeProxy.GetNextProxyType(proxyindex)
                ' A "[" right after the marker's ")" makes an array of the proxy type: rank =
                ' bracketindex - closeindex - 1, so "[]" gives 1 and "[,]" gives 2.
                If Mid(typename, closeindex + 1, 1) = "[" Then
                    Dim bracketindex As Integer = InStr(closeindex, typename, "]")
                    If bracketindex = 0 Then
                        Return Nothing
                    End If

                    Dim rank As Integer = bracketindex - closeindex - 1
                    proxytype = If(rank = 1, proxytype.MakeArrayType(), proxytype.MakeArrayType(rank))
                    closeindex = bracketindex
                End If

                ' The marker and any array suffix are replaced by the proxy type's
                ' assembly-qualified name before the next marker is searched for.
                typename = Left(typename, index - 1) & proxytype.AssemblyQualifiedName & Mid(typename, closeindex + 1)
                ids.Add(id)
            Loop

            proxyids = ids.ToArray()
            t = Me.FindType(typename)
        End If

        If t IsNot Nothing Then
            If t Is GetType(_AmbiguousType) Then
                Matches = 2
            Else
                Matches = 1
                Return Me.factoryimpl_.FindOrCreateNetTypeImpl(t, proxyids)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Clears the factory's caches first, then this context's and every descendant's.
    ''' </summary>
    Public Sub ClearCaches()
        Me.factoryimpl_.ClearCaches()
        Me.ClearCache()
    End Sub

    ''' <summary>
    ''' Lists each GAC assembly name as "#name" followed by CRLF, stopping at the first Nothing or
    ''' empty name from the enumerator.
    ''' </summary>
    Public Function GAC() As String
        Dim sb As New Text.StringBuilder
        Dim cacheenum As New _Fusion.AssemblyCacheEnum(Nothing)
        Do
            Dim name As String = cacheenum.GetNextAssembly()
            If name = Nothing Then
                Exit Do
            End If
            sb.Append("#")
            sb.Append(name)
            sb.Append(vbCrLf)
        Loop
        Return sb.ToString()
    End Function

End Class

End Namespace
