' Wraps a .NET Type for a host that refers to types by integer VT codes, and answers the host's
' questions about it: its names and codes, whether it can be created, cast, converted or assigned,
' and which member, operator or delegate signature fits a call. Validate resolves a member ahead
' of time into a NetMemberImpl or reports that the call must be late bound. InvokeMember performs
' a call at run time, trying base interfaces, default members, array indexing and extension
' methods until one succeeds. A typemap of VT codes lets generic types built over _TypeProxy
' placeholders be mapped to Object (Deproxy) or shown under host names (DeproxyName). Besides vt_,
' which SetTypeDesc can rewrite, only the lazily filled nullable information and a per-source
' conversion cache change after construction.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ComponentModel
Imports System.Dynamic

Namespace FendaLin.Basic
  ''' <summary>
  ''' Derives from MarshalByRefObject, so callers in another application domain reach an instance
  ''' through a proxy rather than a copy.
  ''' </summary>
  <Guid("FB58E7B6-31E4-1110-AD70-AF05701734BE")> _
  Public Class NetTypeImpl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Factory that creates boxes, member wrappers and other type wrappers, and answers the
    ''' IsTypeAllowed, IsDynamicAllowed and IsMemberAllowed checks used throughout.
    ''' </summary>
    Private factoryimpl_ As NetFactoryImpl
    ''' <summary>
    ''' The wrapped type as given, which may still contain _TypeProxy placeholders in its generic
    ''' arguments or element type.
    ''' </summary>
    Private type_ As Type
    ''' <summary>
    ''' VT codes indexed by proxy number; Nothing for types built without proxies, in which case
    ''' Deproxy and DeproxyName leave types and names unchanged.
    ''' </summary>
    Private typemap_() As Integer
    ''' <summary>
    ''' type_ with placeholders replaced by Object; reflection calls, array creation and casts use
    ''' this rather than type_.
    ''' </summary>
    Private deproxiedtype_ As Type
    ''' <summary>
    ''' Code the host knows this type by; the high bits come from the constructor and the low 20
    ''' bits can be replaced by SetTypeDesc.
    ''' </summary>
    Private vt_ As Integer
    ''' <summary>
    ''' Set only by the constructor that takes a VT directly; Nothing otherwise.
    ''' </summary>
    Private vbalias_ As String
    ''' <summary>
    ''' Name supplied at construction, or the assembly-qualified name; LookupName returns it
    ''' unchanged.
    ''' </summary>
    Private lookupname_ As String
    ''' <summary>
    ''' Underlying T when type_ is Nullable(Of T); only meaningful after InitNullableInfo has run.
    ''' </summary>
    Private nullabletype_ As Type
    ''' <summary>
    ''' -1 means InitNullableInfo has not yet run; afterwards it holds 0 or a VT code.
    ''' </summary>
    Private nullablevt_ As Integer = -1
    ''' <summary>
    ''' For enums, the simpletypes_ code of the underlying integral type; 0 for other types.
    ''' </summary>
    Private enumvt_ As Integer
    ''' <summary>
    ''' Per-instance cache of IsConvertableFrom results keyed by the source type, filled on the
    ''' first query for each source.
    ''' </summary>
    Private isconvertablefromdict_ As New Dictionary(Of Type, Boolean)

    ' Mapping of .Net simple types to VT types
    Private Shared simpletypes_ As Dictionary(Of Type, Integer)

    ''' <summary>
    ''' Filled once before first use of the class; the enum branch of the constructor reads it. Keys
    ''' are exact types, so a lookup for any type not listed here misses.
    ''' </summary>
    Shared Sub New()
      simpletypes_ = New Dictionary(Of Type, Integer)
      simpletypes_.Add(GetType(Boolean), &H100000)
      simpletypes_.Add(GetType(Byte), &H100003)
      simpletypes_.Add(GetType(SByte), &H100002)
      simpletypes_.Add(GetType(Short), &H100004)
      simpletypes_.Add(GetType(UShort), &H100005)
      simpletypes_.Add(GetType(Int32), &H100008)
      simpletypes_.Add(GetType(UInt32), &H100009)
      simpletypes_.Add(GetType(Int64), &H100010)
      simpletypes_.Add(GetType(UInt64), &H100011)
      simpletypes_.Add(GetType(Single), &H100020)
      simpletypes_.Add(GetType(Double), &H100040)
      simpletypes_.Add(GetType(Decimal), &H100200)
      simpletypes_.Add(GetType(Date), &H100100)
      simpletypes_.Add(GetType(Char), &H4200001)
      simpletypes_.Add(GetType(String), &H200000)
      simpletypes_.Add(GetType(Object), &HBB00000)
    End Sub


    ' Create a NetTypeImpl from a Type
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As Type, ByVal typemap() As Integer, ByVal lookupname As String)
      factoryimpl_ = factoryimpl
      type_ = type
      typemap_ = typemap
      ' Computed once here so MapType, InvokeMember, BoxCast and the rest reuse the
      ' placeholder-free type without recomputing it.
      deproxiedtype_ = Deproxy(type_, typemap_)

      ' Branch order matters: enums are value types and would otherwise take the value-type
      ' branch, and delegates are classes that would otherwise take the last branch. All four
      ' constants have zero in the low 20 bits, which SetTypeDesc fills later.
      If type_.IsEnum Then
        vt_ = &H8100000
        enumvt_ = &H100008
        ' Replaces the Int32 default with the code of the enum's underlying type, e.g. an enum
        ' declared As Byte gets Byte's entry.
        simpletypes_.TryGetValue(type_.GetEnumUnderlyingType, enumvt_)
      ElseIf type_.IsValueType Then
        vt_ = &H8800000
      ElseIf IsDelegate(type_) Then
        vt_ = &HB000000
      Else
        vt_ = &H9000000
      End If

      lookupname_ = lookupname
    End Sub

    ' VB6 generated classes are converted directly to NetTypeImpls
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As Type, ByVal vt As Integer, ByVal vbalias As String)
      factoryimpl_ = factoryimpl
      type_ = type
      ' No typemap is kept, so the type counts as already deproxied and DeproxyName returns names
      ' unchanged.
      deproxiedtype_ = type_
      vt_ = vt
      vbalias_ = vbalias
      ' Taken from the type itself, so LookupName returns the assembly-qualified name for these
      ' wrappers.
      lookupname_ = type.AssemblyQualifiedName
    End Sub

    ''' <summary>
    ''' Translates InvokeKind into reflection flags: bit 32 selects static members, or a constructor
    ''' call when the name is empty, and the low four bits pick invoke (0), get (1, which may also
    ''' invoke a method or read a field) or set (2 to 14). E.g. kind 33 with name "" gives
    ''' CreateInstance Or OptionalParamBinding; kind 33 with "Count" gives static, public,
    ''' case-insensitive lookup with InvokeMethod, GetProperty and GetField; kind 3 gives instance
    ''' lookup with SetProperty and SetField. MemberName is ByRef, so callers see Nothing replaced
    ''' by "".
    ''' </summary>
    Private Shared Function CalcBindingFlags(ByRef MemberName As String, ByVal InvokeKind As Short) As BindingFlags
      If MemberName Is Nothing Then MemberName = ""
      Dim retval As BindingFlags
      If (InvokeKind And 32) <> 0 Then
        If MemberName = "" Then
          retval = BindingFlags.CreateInstance
        Else
          retval = BindingFlags.IgnoreCase Or BindingFlags.[Static] Or BindingFlags.[Public] Or BindingFlags.FlattenHierarchy
        End If
      Else
        retval = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.[Public] Or BindingFlags.FlattenHierarchy
      End If
      ' CreateInstance may not be combined with the access flags, so they are added only when not
      ' constructing.
      If (retval And BindingFlags.CreateInstance) = 0 Then
        Select Case InvokeKind And 15
          Case 0
            retval = retval Or BindingFlags.InvokeMethod
          Case 1
            retval = retval Or BindingFlags.InvokeMethod Or BindingFlags.GetProperty Or BindingFlags.GetField
          Case 2 To 14
            retval = retval Or BindingFlags.SetProperty Or BindingFlags.SetField
        End Select
      End If
      ' Lets reflection bind calls that leave out trailing optional parameters.
      retval = retval Or BindingFlags.OptionalParamBinding
      Return retval
    End Function

    ' Return a memberinfo after de-proxying the declaringtype
    Friend Shared Function Deproxy(ByVal memberinfo As MemberInfo, ByVal typemap() As Integer) As MemberInfo
      ' Relies on GetMember returning same-named members in the same order on the proxied and the
      ' placeholder-free declaring types, so the position of memberinfo among its overloads
      ' (compared by reference) picks its counterpart. If no position matches, the original member
      ' comes back unchanged.
      If typemap IsNot Nothing Then
        Dim oldtype As Type = memberinfo.DeclaringType
        Dim newtype As Type = Deproxy(oldtype, typemap)
        Dim oldmembers() As MemberInfo = oldtype.GetMember(memberinfo.Name)
        Dim newmembers() As MemberInfo = newtype.GetMember(memberinfo.Name)
        For i As Integer = 0 To UBound(oldmembers)
          If oldmembers(i) Is memberinfo Then memberinfo = newmembers(i) : Exit For
        Next
      End If
      Return memberinfo
    End Function

    ' Return a type after de-proxying the type, replacing _TypeProxy types
    ' by types referenced in the typemap.
    Friend Shared Function Deproxy(ByVal type As Type, ByVal typemap() As Integer) As Type
      ' Only whether typemap is Nothing matters here; its contents are not read. Recursion covers
      ' nesting: for List(Of proxy()), the array element maps to Object, the array type is rebuilt
      ' as Object(), then the generic type is rebuilt from its definition. Unchanged types come
      ' back as the same instance, which callers test with IsNot.
      If typemap IsNot Nothing AndAlso type IsNot GetType([Object]) Then
        ' _TypeProxy entries map to the Object type
        If type.BaseType Is GetType(_TypeProxy) Then
          Return GetType([Object])
        ElseIf type.IsArray Then
          ' Deproxy arrays.
          Dim et As Type = type.GetElementType
          Dim oet As Type = Deproxy(et, typemap)
          If oet IsNot et Then
            Dim rank As Integer = type.GetArrayRank()
            ' MakeArrayType() builds a one-dimensional zero-based vector, whereas MakeArrayType(1)
            ' builds a distinct rank-1 multidimensional array type, so rank 1 is handled
            ' separately.
            If rank = 1 Then Return oet.MakeArrayType()
            Return oet.MakeArrayType(rank)
          End If
        ElseIf type.IsGenericType AndAlso Not type.IsGenericTypeDefinition Then
          ' Deproxy a generic type.
          Dim gdt As Type = type.GetGenericTypeDefinition()
          Dim ta() As Type = type.GetGenericArguments()
          Dim changed As Boolean = False
          For i As Integer = 0 To UBound(ta)
            Dim t As Type = ta(i)
            Dim nt As Type = Deproxy(t, typemap)
            If nt IsNot t Then ta(i) = nt : changed = True
          Next
          ' Rebuilt only when some argument changed, so an untouched generic type keeps its
          ' identity.
          If changed Then type = gdt.MakeGenericType(ta)
        End If
      End If
      Return type
    End Function

    ''' <summary>
    ''' Returns T for Nullable(Of T) and Nothing for everything else; a failure inside
    ''' NullableConverter is also reported as Nothing.
    ''' </summary>
    Friend Shared Function GetNullableUnderlyingType(ByVal type As Type) As Type
      If IsNullableType(type) Then
        Try
          Dim nc As New ComponentModel.NullableConverter(type)
          Return nc.UnderlyingType
        Catch ex As Exception
        End Try
      End If
      Return Nothing
    End Function

    ' Given an object, return an typeinfo reference.
    Private Shared Function GetTypeInfo(ByVal value As Object) As IntPtr
      ' Returns IntPtr.Zero when the object does not implement IDispatch or reports no type
      ' information; otherwise the pointer from GetTypeInfo with index 0 and locale 0.
      Dim disp As IDispatch = TryCast(value, IDispatch)
      If disp Is Nothing Then Return IntPtr.Zero
      Dim CNT As UInteger = 0
      disp.GetTypeInfoCount(CNT)
      If CNT < 1 Then Return IntPtr.Zero
      Dim PTypeInfo As IntPtr
      disp.GetTypeInfo(0, 0, PTypeInfo)
      Return PTypeInfo
    End Function

    ''' <summary>
    ''' Searches the target type first, then the source type, for a public static op_Implicit or
    ''' op_Explicit whose return type is exactly toType and whose single parameter is exactly
    ''' fromType; base types and interfaces of either side do not count. The first match wins, so an
    ''' implicit operator is not preferred over an explicit one.
    ''' </summary>
    Friend Shared Function GetConversionFromMethod(ByVal toType As Type, ByVal fromType As Type) As MethodInfo
      Dim mia() As MethodInfo = toType.GetMethods(BindingFlags.[Static] Or BindingFlags.Public Or BindingFlags.InvokeMethod)
      For Each mi As MethodInfo In mia
        If mi.IsSpecialName AndAlso mi.ReturnType Is toType Then
          If mi.Name = "op_Implicit" OrElse mi.Name = "op_Explicit" Then
            Dim pia() As ParameterInfo = mi.GetParameters()
            If pia.Length = 1 AndAlso pia(0).ParameterType Is fromType Then
              Return mi
            End If
          End If
        End If
      Next
      mia = fromType.GetMethods(BindingFlags.[Static] Or BindingFlags.Public Or BindingFlags.InvokeMethod)
      For Each mi As MethodInfo In mia
        If mi.IsSpecialName AndAlso mi.ReturnType Is toType Then
          If mi.Name = "op_Implicit" OrElse mi.Name = "op_Explicit" Then
            Dim pia() As ParameterInfo = mi.GetParameters()
            If pia.Length = 1 AndAlso pia(0).ParameterType Is fromType Then
              Return mi
            End If
          End If
        End If
      Next
      Return Nothing
    End Function

    ' Is Target Assignale from Source
    Friend Shared Function IsAssignableFrom(ByVal target_type As Type, ByVal source_type As Type) As Boolean
      ' An Object source is accepted for any target, as is an equivalent embedded interop type.
      ' For two interfaces it also accepts when some base interface of the target is assignable
      ' from the source or from one of the source's base interfaces, e.g. source ICollection(Of T)
      ' against target IList(Of T) passes because IList(Of T) inherits ICollection(Of T).
      If source_type Is GetType([Object]) Then Return True
      If source_type.IsEquivalentTo(target_type) Then Return True ' for embedded assemblies supported in .Net 4.
      If target_type.IsAssignableFrom(source_type) Then Return True
      ' temporarly handle the special case of checking one interface against another interface
      If Not target_type.IsInterface Or Not source_type.IsInterface Then Return False
      Dim slis() As Type = source_type.GetInterfaces
      Dim tlis() As Type = target_type.GetInterfaces
      For Each tli In tlis
        If tli.IsAssignableFrom(source_type) Then Return True
        For Each sli In slis
          If tli.IsAssignableFrom(sli) Then Return True
        Next
      Next
      Return False
    End Function

    ' Is a type a coclass
    Friend Shared Function IsCoClass(ByVal type As Type) As Boolean
      ' Looks only at attributes declared on the type itself, not inherited ones.
      Dim objarr() As Object = type.GetCustomAttributes(GetType(CoClassAttribute), False)
      Return objarr IsNot Nothing AndAlso objarr.Length > 0
    End Function

    ' Is a type interface marked as a COM Event interface
    Friend Shared Function IsComEventInterface(ByVal type As Type) As Boolean
      Dim objarr() As Object = type.GetCustomAttributes(GetType(ComEventInterfaceAttribute), False)
      Return objarr IsNot Nothing And objarr.Length > 0
    End Function

    Friend Shared Function IsConvertableFrom(ByVal toType As Type, ByVal fromType As Type) As Boolean
      Dim mi As Reflection.MethodInfo = GetConversionFromMethod(toType, fromType)
      Return mi IsNot Nothing
    End Function

    Friend Shared Function IsDelegate(ByVal type As Type) As Boolean
      Return GetType([Delegate]).IsAssignableFrom(type) OrElse GetType(MulticastDelegate).IsAssignableFrom(type)
    End Function

    ' Is a Type a Nullable<T> type
    Friend Shared Function IsNullableType(ByVal type As Type) As Boolean
      ' True for constructed Nullable(Of T) such as Integer?; the open definition Nullable(Of )
      ' also passes, since it is its own generic definition.
      Return type.IsGenericType AndAlso Not type.GetGenericTypeDefinition() Is Nothing AndAlso type.GetGenericTypeDefinition().Equals(GetType(Nullable(Of )))
    End Function

    ' Is a MemberInfo a ParamArray method
    Friend Shared Function IsParamArray(ByVal mi As MemberInfo) As Boolean
      Dim args() As ParameterInfo = Nothing
      ' Only constructors and methods are inspected; properties and other members yield False. The
      ' last parameter decides, since a ParamArray must come last.
      Select Case mi.MemberType
        Case MemberTypes.Constructor
          args = DirectCast(mi, ConstructorInfo).GetParameters()
        Case MemberTypes.Method
          args = DirectCast(mi, MethodInfo).GetParameters()
      End Select
      Return args IsNot Nothing AndAlso args.Length > 0 AndAlso IsParamArray(args(UBound(args)))
    End Function

    ' Is a ParameterInfo a ParamArray parameter
    Friend Shared Function IsParamArray(ByVal pi As ParameterInfo) As Boolean
      Dim objarr() As Object = pi.GetCustomAttributes(GetType(ParamArrayAttribute), False)
      Return objarr IsNot Nothing And objarr.Length > 0
    End Function

    Private Function IsSameTypeMap(ByVal typemap() As Integer) As Boolean
      ' Compares element by element; a Nothing map on either side never matches, even against
      ' another Nothing.
      If typemap Is Nothing OrElse typemap_ Is Nothing OrElse typemap.Length <> typemap_.Length Then Return False
      For i As Integer = 0 To UBound(typemap)
        If typemap(i) <> typemap_(i) Then Return False
      Next
      Return True
    End Function

    ' Check that an object is participating in runtime callable wrapper scheme
    ' before trying to convert a ComObject into a .NET wrapper
    Friend Shared Function TryComCast(ByVal obj As Object, ByVal type As Type) As Object
      ' Non-COM objects pass through unchanged; a COM object is rewrapped as the requested type,
      ' and if CreateWrapperOfType throws the original object is returned.
      If obj Is Nothing Then Return Nothing
      Try
        If Not obj.GetType().IsCOMObject Then Return obj
        obj = Runtime.InteropServices.Marshal.CreateWrapperOfType(obj, type)
      Catch
        ' pass through, obj will be set to the original object
      End Try
      Return obj
    End Function

    ' If a typemap is set, replace $FendaLin() type proxies in the
    ' name with the actual COM type name.
    Private Function DeproxyName(ByVal name As String) As String
      ' Walks only the top-level generic arguments of type_, so proxies nested deeper stay in the
      ' name. Generic arguments appear in FullName and AssemblyQualifiedName as bracketed
      ' assembly-qualified names, which is why t.AssemblyQualifiedName is the search text. E.g. an
      ' argument _TypeProxy0 with typemap_(0) = 5 and GetVTName(5) = "Foo" is replaced once, from
      ' the first occurrence, by "$FendaLin(Foo=5)".
      If typemap_ IsNot Nothing Then
        Dim types() As Type = type_.GetGenericArguments()
        For i As Integer = 0 To UBound(types)
          Dim t As Type = types(i)
          ' Looks through one array level, so both a proxy and an array of a proxy are renamed.
          If If(t.IsArray, t.GetElementType, t).BaseType Is GetType(_TypeProxy) Then
            ' The proxy index is the digit after the proxy type's first ten characters, and it
            ' indexes typemap_; an array proxy keeps its brackets ("_TypeProxy0[]").
            Dim index As Integer = CInt(t.Name.Substring(10, 1))
            Dim vt As Integer = typemap_(index)
            Dim vtname As String = factoryimpl_.GetCallbackImpl().GetVTName(vt)
            Dim _proxy As String = "$FendaLin(" & vtname & "=" & vt & ")" & t.Name.Substring(11)
            Dim fullname As String = t.AssemblyQualifiedName
            name = Replace(name, fullname, _proxy, 1, 1)
          End If
        Next
      End If
      Return name
    End Function

    ' Initialize nullable information if it hasn't been done yet
    Private Sub InitNullableInfo()
      ' Runs once, guarded by the -1 sentinel. Reference types report their own VT, except the
      ' Object wrapper, which reports 0; value types report 0 unless they are Nullable(Of T), in
      ' which case T's wrapper is found or created through the factory and its VT is used. E.g.
      ' for Nullable(Of Integer), nullabletype_ becomes Integer and nullablevt_ the VT of
      ' Integer's wrapper.
      If nullablevt_ = -1 Then
        If Not type_.IsValueType Then
          nullablevt_ = If(vt_ = &HBB00000, 0, vt_)
        Else
          nullabletype_ = NetTypeImpl.GetNullableUnderlyingType(type_)
          If nullabletype_ Is Nothing Then
            nullablevt_ = 0
          Else
            Dim nti As NetTypeImpl = factoryimpl_.FindOrCreateNetTypeImpl(nullabletype_, Nothing)
            nullablevt_ = nti.VT()
          End If
        End If
      End If
    End Sub

    ' Map back from a VT type code to the type
    Friend Function MapType(ByVal vt As Integer, ByVal typemap() As Integer) As Type
      ' Turns a VT code from a call signature back into a Type: this wrapper's own code gives
      ' type_, &H5F00001 gives _Delegate, and on the Object wrapper a code found in the typemap
      ' gives the proxy type for its index. E.g. with typemap {7, 12}, MapType(12, map) on the
      ' Object wrapper returns _TypeProxy.GetProxyType(1). Any other code falls back to
      ' deproxiedtype_.
      If vt = vt_ Then
        Return type_
      ElseIf vt = &H5F00001 Then
        Return GetType(_Delegate)
      ElseIf Not vt = 0 AndAlso typemap IsNot Nothing AndAlso type_ Is GetType([Object]) Then
        For i As Integer = 0 To UBound(typemap)
          If vt = typemap(i) Then Return _TypeProxy.GetProxyType(i)
        Next
      End If
      Return deproxiedtype_
    End Function

    Private ReadOnly Property [NullableType]() As Type
      Get
        ' Triggers the lazy nullable initialization; the result is Nothing unless type_ is
        ' Nullable(Of T).
        InitNullableInfo()
        Return nullabletype_
      End Get
    End Property

    Public Function Name() As String
      ' An open generic definition has no proxy arguments, so its FullName is returned as is.
      If type_.IsGenericTypeDefinition Then
        Return type_.FullName
      End If
      Return DeproxyName(type_.FullName)
    End Function

    Public Function VT() As Integer
      Return vt_
    End Function

    Public Sub SetTypeDesc(ByVal TypeDesc As Integer)
      Const vt_mask As Integer = &HFFFFF
      ' Keeps every bit above the low 20 and takes the low 20 from TypeDesc; e.g. vt_ &H9000000
      ' with TypeDesc &H123456 gives &H9023456, because TypeDesc's bits from &H100000 upward are
      ' masked off.
      vt_ = (vt_ And (Not vt_mask)) Or (TypeDesc And vt_mask)
    End Sub

    Public Function Createable() As Boolean
      ' Abstract types, interfaces included, count as creatable only when NetContextImpl reports a
      ' coclass implementation for them.
      Return Not type_.IsAbstract OrElse NetContextImpl.GetCoClassImplementation(type_) IsNot Nothing
    End Function

    Public Function VBAlias() As String
      Return vbalias_
    End Function

    ' Invoke Member
    Public Function InvokeMember( _
      ByVal boximpl As NetBoxImpl, _
      ByVal contextimpl As NetContextImpl, _
      ByVal MemberName As String, _
      ByVal InvokeKind As Short, _
      ByRef Args() As NetBoxImpl, _
      ByVal Names() As String, _
      ByRef Hint As Integer, _
      ByRef Ex As NetBoxImpl _
      ) As NetBoxImpl
      ' Run-time entry point: unboxes the argument boxes, calls InvokeMember_, then writes
      ' possibly changed ByRef values back into Args. Failures are not thrown to the caller; the
      ' exception is boxed into Ex and the result box is built from Nothing. When bit 256 is set
      ' and the target implements IDynamicMetaObjectProvider, bits 128 and 1024 are added so
      ' InvokeMember_ dispatches through CallByName instead of reflection.
      If (InvokeKind And 256) <> 0 AndAlso TypeOf boximpl.GetValueRaw() Is System.Dynamic.IDynamicMetaObjectProvider Then
        ' Adjust flags for dynamic call
        If Not factoryimpl_.IsDynamicAllowed(type_, MemberName) Then Throw New Exception("Dynamic method call not allowed.")
        InvokeKind = CShort(InvokeKind Or 128 Or 1024)
      End If
      Dim values() As Object = NetBoxImpl.Values(Args)
      Dim rawtarget As Object = If(boximpl Is Nothing, Nothing, boximpl.GetValueRaw())
      Dim retval As Object = Nothing
      Try
        retval = InvokeMember_(rawtarget, contextimpl, MemberName, InvokeKind, values, Names, Hint)
        If boximpl IsNot Nothing Then
          boximpl.FixIndexedArray()
        End If
        ' CopyBack is skipped when the call throws, because the Catch is entered first.
        factoryimpl_.CopyBack(Args, values, -1, False)
      Catch e As Exception
        Ex = factoryimpl_.CreateBoxImpl(e)
      End Try
      Return factoryimpl_.CreateBoxImpl(retval)
    End Function

    ' Note that rawtarget can be nothing indicating Typelib or Static invoke
    Private Function InvokeMember_( _
      ByVal target As Object, _
      ByVal contextimpl As NetContextImpl, _
      ByVal MemberName As String, _
      ByVal InvokeKind As Short, _
      ByRef values() As Object, _
      ByVal Names() As String, _
      ByRef Hint As Integer _
      ) As Object

      ' Bit 1024 selects dispatch through Microsoft.VisualBasic.CallByName; with it, bit 128 clear
      ' passes the low four bits straight through as a CallType, while bit 128 set maps kinds 0, 1
      ' and 2 to Method, Get and Set. Without bit 1024 the call goes through Type.InvokeMember
      ' with a _Binder, searching the type, its base interfaces and finally Object, then default
      ' members, array indexing and extension methods. Exceptions are collected along the way and
      ' the last one is thrown at the end.
      Dim dynamic As Boolean = (InvokeKind And 1024) <> 0
      Dim late As Boolean = dynamic AndAlso (InvokeKind And 128) = 0

      ' For Late Bound PropPut convert to InvokeMethod and make assignment
      ' PropSet are not converted - these should invoke the indexed set
      ' In either case the put may fail with argument exception at runtime.
      If Not late AndAlso (InvokeKind And 15) > 2 Then
        Dim newinvokekind As Short = CShort((InvokeKind And &HFFF0) Or 1)
        Dim args() As Object = New [Object](-1) {}
        If values.Length > 1 Then
          ReDim args(UBound(values) - 1)
          For i As Integer = 0 To UBound(args)
            args(i) = values(i)
          Next
        End If
        Dim puthint As Integer = 0
        Dim obj As Object = InvokeMember_(target, contextimpl, MemberName, newinvokekind, args, Names, puthint)
        Util.SetOp_(InvokeKind And 15, obj, values(UBound(values)))
        values(UBound(values)) = obj
        InvokeKind = CShort((InvokeKind And &HFFF0) Or 2)
      End If

      Dim ex As Exception = Nothing
      Dim retval As Object = Nothing
      If dynamic Then

        Try
          ' Starts as the raw low bits and is only remapped in the non-late case.
          Dim call_type As CallType = CType(InvokeKind And 15, CallType)
          If Not late Then
            Select Case InvokeKind And 15
              Case 0
                call_type = CallType.Method
              Case 1
                call_type = CallType.Get
              Case 2
                call_type = CallType.Set
              Case Else
                ' Only kinds 0 to 2 arrive here in the non-late case, since higher kinds were
                ' rewritten to 2 above.
                Throw New Exception("Internal error, invalid InvokeKind")
            End Select
          End If
          If values Is Nothing Then
            retval = Microsoft.VisualBasic.CallByName(target, MemberName, call_type)
          Else
            retval = Microsoft.VisualBasic.CallByName(target, MemberName, call_type, values)
          End If
        Catch e As Exception
          ex = e
        End Try

      Else

        ' Starts from the placeholder-free type; later reassigned to a coclass, to each searched
        ' interface, or to the extension receiver's type.
        Dim type As Type = deproxiedtype_

        'For shared member invocation, rawtarget will always be nothing, for InstanceInvocation we should always use
        'the runtime type rather than the static type.  If there was a static type, we would have a virtual method
        'invocation on the object and depend on the vtable to give us the correct method to call so the static type would
        'no longer play a role.  In this case, the CLR will you use the runtime type except in some oddities in how
        'interfaces are handled.  

        Dim bindingflags As BindingFlags = CalcBindingFlags(MemberName, InvokeKind)

        ' Constructing an interface type creates its coclass implementation instead.
        If (bindingflags And BindingFlags.CreateInstance) <> 0 Then
          Dim coclass As Type = NetContextImpl.GetCoClassImplementation(type)
          If coclass IsNot Nothing Then type = coclass
        End If

        ' Only static and constructor calls (bit 32) may run without a target.
        If (InvokeKind And 32) = 0 AndAlso target Is Nothing Then Throw New NullReferenceException()
        ' With bit 2048, a non-enum type must have a public field of exactly this name, e.g.
        ' asking for a property this way throws.
        If (InvokeKind And 2048) <> 0 AndAlso Not type.IsEnum Then
          If type.GetField(MemberName) Is Nothing Then
            Throw New Exception("Not a constant type.")
          End If
        End If

        Dim indexedarray As Array = Nothing
        ' An empty member name on an array target means indexing it, which is handled after the
        ' search.
        If MemberName = "" Then
          indexedarray = TryCast(target, Array)
        End If

        ' Ref parameters don't seem to trigger a match with regular
        ' binder invoke, so manage these by hand instead.

        Dim modifiers() As ParameterModifier = Nothing
        ' Marks every argument as by-reference so Type.InvokeMember can match ByRef parameters and
        ' write their new values back into values.
        If values IsNot Nothing AndAlso values.Length > 0 Then
          Dim pm As New ParameterModifier(values.Length)
          For i As Integer = 0 To values.Length - 1
            pm(i) = True
          Next
          modifiers = New ParameterModifier() {pm}
        End If

        Dim settingarrayelement As Boolean = False
        Dim mmissing As Exception = Nothing
        ' Hint carries the previous resolution between calls: 0 means none, Integer.MaxValue means
        ' an extension method was used, an odd value i - 1 means a direct invoke succeeded at step
        ' i, and an even value i means the default-member route succeeded at step i. Steps are
        ' numbered 2, 4, 6, one per dequeued type. E.g. Hint 3 skips the direct attempt on the
        ' first type and retries only on the second; Hint 4 skips direct attempts and tries the
        ' default member only on the second type.
        If Hint = Integer.MaxValue Then
          settingarrayelement = True
        ElseIf indexedarray Is Nothing Then
          Dim i As Integer = 0
          ' Remembers whether the search began on an interface, so Object is appended once the
          ' interface chain runs out.
          Dim IsInterface As Boolean = type.IsInterface
          Dim types As New Queue
          types.Enqueue(type)
          While types.Count > 0
            i = i + 2
            type = DirectCast(types.Dequeue, Type)

            ' Checked for every dequeued type before trying it, and only when there is a target; a
            ' refusal aborts the whole call.
            If target IsNot Nothing AndAlso Not factoryimpl_.IsDynamicAllowed(type, MemberName) Then
              Throw New Exception("Dynamic method call not allowed.")
            End If

            Dim binder As New _Binder(factoryimpl_, type, typemap_)
            ' Reset at each step so results from the previous type do not carry into this attempt.
            indexedarray = Nothing
            settingarrayelement = False
            If Hint > 0 AndAlso Hint + 1 <> i Then
              settingarrayelement = True
            Else
              Try
                ' The value-type target goes through a ValueType variable and is assigned back
                ' afterwards, so the box that Type.InvokeMember acted on is the one kept in
                ' target.
                If type.IsValueType AndAlso target IsNot Nothing Then
                  Dim boxed As ValueType = target
                  retval = type.InvokeMember( _
                    MemberName, bindingflags, binder, _
                    boxed, _
                    values, modifiers, Nothing, Names)
                  ex = Nothing
                  mmissing = Nothing
                  target = boxed
                Else
                  ' A COM object is rewrapped as the type being searched before the call; other
                  ' objects pass through.
                  target = TryComCast(target, type)
                  retval = type.InvokeMember( _
                    MemberName, bindingflags, binder, _
                    target, _
                    values, modifiers, Nothing, Names)
                  ex = Nothing
                  mmissing = Nothing
                End If
              Catch mme As MissingMethodException
                mmissing = mme
                settingarrayelement = True
              Catch comex As Runtime.InteropServices.COMException
                If comex.ErrorCode = &H80020006 Then
                  mmissing = comex
                  settingarrayelement = True
                Else
                  ex = comex
                End If
              Catch tae As TargetInvocationException
                ' An exception thrown by the invoked member itself is unwrapped so the caller sees
                ' that exception.
                If tae.InnerException IsNot Nothing Then
                  ex = tae.InnerException
                ElseIf ex Is Nothing AndAlso type.IsImport Then
                  mmissing = tae
                  settingarrayelement = True
                Else
                  ex = tae
                End If
              Catch te As System.Reflection.TargetException
                If type.IsImport Then
                  mmissing = te
                  settingarrayelement = True
                Else
                  ex = te
                End If
              Catch e As Exception
                ex = e
              End Try
              ' Records step i - 1 (odd) so the next call goes straight to this type's direct
              ' attempt.
              If Not settingarrayelement Then Hint = i - 1
            End If

            If settingarrayelement Then
              ' Default-member fallback, only when arguments were given: read MemberName with no
              ' arguments, then either keep the result for indexing if it is an array, or invoke
              ' the result's own default member ("") with the original arguments. E.g.
              ' obj.Items(2), where Items is a parameterless property returning a List, ends up
              ' calling the List's default member with 2.
              If Hint = 0 OrElse Hint = i Then
                If values IsNot Nothing AndAlso values.Length > 0 Then

                  ' Try to resolve member as a default property

                  settingarrayelement = False

                  Dim defflags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.[Public] Or BindingFlags.FlattenHierarchy Or BindingFlags.InvokeMethod Or BindingFlags.GetField Or BindingFlags.GetProperty Or BindingFlags.OptionalParamBinding
                  Try
                    target = TryComCast(target, type)
                    Dim defaultvalue As Object = type.InvokeMember( _
                      MemberName, defflags, binder, _
                      target, _
                      Nothing, Nothing, Nothing, Nothing)

                    Try
                      ' An array result is not indexed here; it stays in indexedarray for the
                      ' indexing code after the loop.
                      indexedarray = TryCast(defaultvalue, Array)
                      If indexedarray Is Nothing Then
                        Dim defaulttype As Type = defaultvalue.GetType
                        Dim defaultbinder As New _Binder(factoryimpl_, defaulttype, typemap_)
                        retval = defaulttype.InvokeMember( _
                          "", bindingflags, defaultbinder, _
                          defaultvalue, _
                          values, modifiers, Nothing, Names)
                        ex = Nothing
                        mmissing = Nothing
                      End If
                    Catch tae As TargetInvocationException
                      If tae.InnerException IsNot Nothing Then
                        ex = tae.InnerException
                      ElseIf ex IsNot Nothing Then
                        ex = tae
                      End If
                    Catch e As Exception
                      ex = e
                      ex = mmissing
                    End Try

                  Catch mme As MissingMethodException
                    ex = mme
                    mmissing = mme
                    settingarrayelement = True
                  Catch comex As Runtime.InteropServices.COMException
                    If comex.ErrorCode = &H80020006 Then
                      ex = comex
                      mmissing = comex
                      settingarrayelement = True
                    Else
                      ex = mmissing
                    End If
                  Catch tae As TargetInvocationException
                    If tae.InnerException Is Nothing AndAlso type.IsImport Then
                      ex = tae
                      mmissing = tae
                      settingarrayelement = True
                    Else
                      ex = tae
                    End If
                  Catch te As System.Reflection.TargetException
                    If type.IsImport Then
                      ex = te
                      mmissing = te
                      settingarrayelement = True
                    Else
                      ex = te
                    End If
                  Catch
                    ex = mmissing
                  End Try
                  ' Records step i (even) so the next call goes straight to the default-member
                  ' route on this type.
                  If Not settingarrayelement Then Hint = i

                End If
              End If
            End If
            'This member was not found on the current type and parameters.  Before trying a base interface or
            'the next base type.  If we have previously detected that it might be worth trying at runtime (ex. interop type/IDispatch)
            'then lets swith over now and attempt to resolve at runtime
            If Not settingarrayelement OrElse (Hint > 0 AndAlso i >= Hint) Then
              ' Leaves the loop once something resolved or failed for another reason, or once the
              ' remembered step has been passed; otherwise more types are queued below.
              Exit While
            End If
            ' Only interfaces and COM object types add base interfaces; for a class the single
            ' attempt already sees inherited public members.
            If type.IsInterface OrElse type.IsCOMObject Then
              For Each bi As Type In type.GetInterfaces
                If bi.IsVisible AndAlso Not IsComEventInterface(bi) Then
                  types.Enqueue(bi)
                End If
              Next
            End If
            If IsInterface AndAlso types.Count = 0 Then
              IsInterface = False
              types.Enqueue(GetType([Object]))
              ' All .Net types are derived from [Object].
            End If
          End While
        End If

        ' Array indexing: each argument is an index converted with CInt, except that for a set
        ' (kind 2) the last argument is the new element. E.g. values {1, 2} reads element (1, 2);
        ' for a set, {1, 2, x} stores x at (1, 2). With values Nothing, or a set with only the new
        ' element, there is no index and the call ends with the saved not-found error or an
        ' ArgumentException.
        If indexedarray IsNot Nothing Then
          Dim isset As Boolean = (InvokeKind And 15) = 2
          If values Is Nothing OrElse (isset AndAlso values.Length = 1) Then
            ex = mmissing
            If ex Is Nothing Then Throw New ArgumentException()
          Else
            Dim rank As Integer = UBound(values)
            If isset Then rank -= 1
            Dim indices(rank) As Integer
            For i As Integer = 0 To UBound(indices)
              indices(i) = CInt(values(i))
            Next
            If isset Then
              indexedarray.SetValue(values(UBound(values)), indices)
            Else
              retval = indexedarray.GetValue(indices)
            End If
          End If
        ElseIf settingarrayelement AndAlso contextimpl IsNot Nothing Then
          ' Extension methods are tried at most once per call, when no hint was recorded or the
          ' previous call also ended here, and never for static, constructor (bit 32) or bit-256
          ' calls.
          If Hint = 0 OrElse Hint = Integer.MaxValue Then ' just try once at runtime...
            If (InvokeKind And 32) = 0 AndAlso _
               (InvokeKind And 256) = 0 _
            Then
              'If rawtarget is something then we want to resolve it at runtime (setting the Extension Method flag)
              Dim types() As Type = New [Type](-1) {}
              If values IsNot Nothing Then
                ReDim types(UBound(values))
                For i As Integer = 0 To UBound(values)
                  ' Argument types come from the run-time values; a Nothing argument is matched as
                  ' Object.
                  types(i) = If(values(i) Is Nothing, GetType([Object]), values(i).GetType)
                Next
              End If
              If type Is GetType(System.Array) AndAlso target IsNot Nothing Then
                ' Cast extension method call to typeof(array) to the actual container.
                type = target.GetType()
              End If
              Dim em As MethodInfo = contextimpl.GetExtensionMethod(type, MemberName, types, 0)
              If em IsNot Nothing Then
                ' Remembering Integer.MaxValue makes the next call skip the reflection search and
                ' come straight here.
                Hint = Integer.MaxValue
                settingarrayelement = False
                Dim valuecount As Integer = If(values Is Nothing, 0, values.Length)
                ' extensionargs(0) is the receiver, and missing trailing arguments take the
                ' parameter defaults. For a three-parameter method given one value, extensionargs
                ' is {target, values(0), default of the third parameter}.
                Dim extensionargs(em.GetParameters.Length - 1) As Object
                extensionargs(0) = target
                For i As Integer = 1 To UBound(extensionargs)
                  extensionargs(i) = If(i <= valuecount, values(i - 1), em.GetParameters()(i).DefaultValue)
                Next
                Dim bflags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Static Or BindingFlags.[Public] Or BindingFlags.InvokeMethod Or BindingFlags.GetField Or BindingFlags.GetProperty
                ' The binder is built for the receiver parameter's type rather than type_.
                Dim btype As Type = em.GetParameters()(0).ParameterType
                Dim binder As New _Binder(factoryimpl_, btype, typemap_)
                Try
                  retval = em.Invoke(Nothing, bflags, binder, extensionargs, Nothing)
                  ex = Nothing
                Catch missing As System.MissingMethodException
                  settingarrayelement = True
                Catch e As Exception
                  ex = e
                End Try
                ' Copies arguments that MethodInfo.Invoke may have updated through ByRef
                ' parameters back into values, so InvokeMember can pass them to CopyBack; the
                ' receiver in extensionargs(0) is not copied.
                For i As Integer = 1 To valuecount
                  values(i - 1) = extensionargs(i)
                Next
              End If
            End If
          End If
        End If
        ' Still unresolved with no captured exception: reports a missing member under type_'s
        ' name, not the name of whichever interface was searched last.
        If settingarrayelement AndAlso ex Is Nothing Then
          Throw New MissingMethodException(type_.Name, MemberName)
        End If
      End If

      ' Exceptions were held in ex so a later fallback could still succeed and clear them; only
      ' what remains is raised.
      If ex IsNot Nothing Then Throw ex
      Return retval
    End Function

    Public Function Keywords() As String
      Return ""
    End Function

    ''' <summary>
    ''' Writes each VT followed by a comma, so codes 8 and 9 give "8,9," and an empty array gives
    ''' ""; Nothing gives Nothing. This instance's own state is not used.
    ''' </summary>
    Public Function EncodeTypeImpls(ByVal typeimpls() As NetTypeImpl) As String
      If typeimpls Is Nothing Then Return Nothing
      Dim sb As New StringBuilder
      For Each nti As NetTypeImpl In typeimpls
        sb.Append(nti.VT())
        sb.Append(","c)
      Next
      Return sb.ToString()
    End Function

    ''' <summary>
    ''' Bits &amp;H7000 of InvokeKind filter members by parameter shape: 0 accepts anything,
    ''' &amp;H4000 requires no parameters, &amp;H5000 and &amp;H7000 require at least one,
    ''' &amp;H6000 requires a first parameter that is not optional, and &amp;H1000 to &amp;H3000
    ''' reject everything. Properties are judged by the getter's parameters, or the setter's when
    ''' there is no getter. With extension True the receiver is not counted, e.g. an extension
    ''' method with only the receiver has no parameters for &amp;H5000.
    ''' </summary>
    Friend Shared Function Invokable(ByVal mi As Reflection.MemberInfo, ByVal InvokeKind As Short, ByVal [extension] As Boolean) As Boolean
      If mi Is Nothing Then Return False
      Dim pindex As Short = CShort(InvokeKind And &H7000)
      If pindex = 0 Then Return True
      Dim pis() As ParameterInfo = Nothing
      Select Case mi.MemberType
        Case MemberTypes.Constructor
          pis = DirectCast(mi, ConstructorInfo).GetParameters()
        Case MemberTypes.Method
          pis = DirectCast(mi, MethodInfo).GetParameters()
        Case MemberTypes.Property
          Dim pi As PropertyInfo = DirectCast(mi, PropertyInfo)
          Dim m As MethodInfo = pi.GetGetMethod
          If m Is Nothing Then m = pi.GetSetMethod
          If m IsNot Nothing Then pis = m.GetParameters
      End Select
      Select Case (InvokeKind And &H7000)
        Case &H4000
          Return Not HasParams(mi, pis, [extension])
        Case &H5000
          Return HasParams(mi, pis, [extension])
        Case &H6000
          Return RequiresParams(mi, pis, [extension])
        Case &H7000
          Return HasParams(mi, pis, [extension])
      End Select
      Return False
    End Function

    Friend Shared Function HasParams(ByVal mi As Reflection.MemberInfo, ByVal pis() As Reflection.ParameterInfo, ByVal [extension] As Boolean) As Boolean
      ' mi is not used; only the number of parameters beyond the skipped receiver matters.
      Dim cnt As Integer = If([extension], 1, 0)
      Return pis IsNot Nothing AndAlso pis.Length > cnt
    End Function

    ''' <summary>
    ''' For an extension method the first parameter after the receiver decides, e.g. (receiver,
    ''' Optional x) gives False and (receiver, x) gives True.
    ''' </summary>
    Friend Shared Function RequiresParams(ByVal mi As Reflection.MemberInfo, ByVal pis() As Reflection.ParameterInfo, ByVal [extension] As Boolean) As Boolean
      Dim cnt As Integer = If([extension], 1, 0)
      If pis Is Nothing OrElse pis.Length <= cnt Then Return False
      If cnt = pis.Length AndAlso IsParamArray(mi) Then Return False
      Return Not pis(cnt).IsOptional
    End Function

    ''' <summary>
    ''' Compile-time resolution: returns a NetMemberImpl for the chosen member, or Nothing with
    ''' LateBound True when the call must be resolved at run time (no context, a dynamic-object
    ''' type, or an Object receiver). typeimpls and vts run in parallel, one entry per argument, and
    ''' for a set the last entry is the assigned value. Parameterless gets and sets try a property
    ''' or field first; otherwise argument types are mapped through MapType and the type's members
    ''' are searched, then extension methods.
    ''' </summary>
    Public Function Validate(ByVal contextimpl As NetContextImpl, ByVal MemberName As String, ByVal InvokeKind As Short, ByVal typeimpls() As NetTypeImpl, ByVal vts() As Integer, ByVal Names() As String, ByRef LateBound As Boolean) As NetMemberImpl
      If Names IsNot Nothing AndAlso Names.Length > 0 Then Throw New System.Exception("Named parameters are not supported.")
      If contextimpl Is Nothing Then
        LateBound = True
        Return Nothing
      End If
      'The @==> operator (dynamic) is being used, just always choose to LateBound
      If GetType(IDynamicMetaObjectProvider).IsAssignableFrom(type_) Then
        LateBound = True
        Return Nothing
      End If
      LateBound = False
      Dim nmi As NetMemberImpl = Nothing
      Dim bindingflags As BindingFlags = CalcBindingFlags(MemberName, InvokeKind)
      Dim forcemethod As Boolean = False
      ' Shapes &H5000 to &H7000 need parameters, so the parameterless property and field shortcut
      ' is skipped for them.
      Select Case (InvokeKind And &H7000)
        Case &H5000, &H6000, &H7000
          forcemethod = True
      End Select

      ' If no arguments are provided, try to find a field or
      ' property before trying a member.
      If Not forcemethod AndAlso _
         (bindingflags And (BindingFlags.SetProperty Or BindingFlags.GetProperty)) <> 0 AndAlso _
         typeimpls Is Nothing _
      Then
        Dim pinfo As PropertyInfo = Nothing
        Try
          ' Searches without FlattenHierarchy, so inherited static properties are not considered
          ' here, and accepts only non-indexed properties whose accessor's static-ness matches the
          ' requested binding; an exception from the lookup is swallowed.
          pinfo = type_.GetProperty(MemberName, bindingflags And Not BindingFlags.FlattenHierarchy)
          If pinfo IsNot Nothing AndAlso _
             pinfo.GetIndexParameters().Length = 0 Then

            Dim minfo As MethodInfo = pinfo.GetGetMethod
            If minfo Is Nothing Then minfo = pinfo.GetSetMethod
            If minfo IsNot Nothing AndAlso _
               minfo.IsStatic() = ((bindingflags And BindingFlags.Static) <> 0) Then

              nmi = New NetMemberImpl(factoryimpl_, type_, typemap_, pinfo)
            End If
          End If
        Catch
        End Try
        ' Fields are tried only when no property of that name was found at all, not even an
        ' indexed one.
        If pinfo Is Nothing Then
          Dim finfo As FieldInfo = type_.GetField(MemberName, bindingflags)
          If finfo IsNot Nothing Then
            nmi = New NetMemberImpl(factoryimpl_, type_, typemap_, finfo)
          End If
        End If
      End If

      Dim t As Type = type_
      If nmi Is Nothing Then

        ' Convert the argument list.  Do this in
        ' one place.
        Dim typearr() As Type = New [Type](-1) {}
        ' An entry stays Nothing when its typeimpl is Nothing; vts must have at least as many
        ' entries as typeimpls.
        If typeimpls IsNot Nothing Then
          ReDim typearr(UBound(typeimpls))
          For i As Integer = 0 To UBound(typeimpls)
            If typeimpls(i) IsNot Nothing Then
              typearr(i) = typeimpls(i).MapType(vts(i), typemap_)
            End If
          Next
        End If

        ' For a Createinstance, assume that the invoked type is public, instance (allow static variations.)
        ' Also, try to convert interface types to implementation types.
        If (bindingflags And BindingFlags.CreateInstance) <> 0 Then
          bindingflags = bindingflags Or BindingFlags.[Public] Or BindingFlags.Instance
          Dim coclass As Type = NetContextImpl.GetCoClassImplementation(t)
          If coclass IsNot Nothing Then t = coclass
        End If
        If (bindingflags And (BindingFlags.SetField Or BindingFlags.SetProperty)) <> 0 AndAlso typeimpls IsNot Nothing Then
          ' For a set the last argument is the assigned value rather than a parameter, so it is
          ' dropped from the types used for matching: three typeimpls give a two-entry typearr.
          ReDim Preserve typearr(UBound(typearr) - 1)
        End If

        nmi = Validate(t, MemberName, bindingflags, typearr, Names, InvokeKind, LateBound)

        ' An Object receiver reached in the inner Validate forces late binding and discards any
        ' result.
        If LateBound Then
          nmi = Nothing

        ElseIf nmi Is Nothing AndAlso contextimpl IsNot Nothing AndAlso ((InvokeKind And 32) = 0) AndAlso ((InvokeKind And 256) = 0) Then
          ' Try an extension method
          Dim em As MethodInfo = contextimpl.GetExtensionMethod(deproxiedtype_, MemberName, typearr, InvokeKind)
          If em IsNot Nothing Then
            ' Reached only for instance member calls (bits 32 and 256 clear) that found nothing;
            ' the extension lookup runs against the placeholder-free type.
            Return New NetMemberImpl(factoryimpl_, em.DeclaringType, typemap_, em, True)
          End If
        End If
      End If
      Return nmi
    End Function

    ''' <summary>
    ''' Breadth-first search over t, its visible non-event base interfaces, and Object when t was an
    ''' interface. At each type _SearchCriteria.Search proposes named candidates; failing those it
    ''' tries constructors for CreateInstance, default members for an empty name, and then a member
    ''' from NoParamMember whose resulting type is searched recursively for its default member. If
    ''' some type had a possible candidate but none fitted, an ArgumentException about parameters is
    ''' thrown unless shape &amp;H1000 was requested.
    ''' </summary>
    Private Function Validate( _
       ByVal t As Type, _
       ByVal MemberName As String, _
       ByVal bf As BindingFlags, _
       ByVal ts() As Type, _
       ByVal Names() As String, _
       ByVal InvokeKind As Short, _
       ByRef LateBound As Boolean) As NetMemberImpl

      ' Object offers nothing to bind against, so calls on it are left to run time.
      LateBound = t Is GetType([Object])
      If LateBound Then Return Nothing

      Dim isinterface As Boolean = t.IsInterface
      Dim types As New Queue
      types.Enqueue(t)
      Dim notstatic As Boolean = False
      Dim setter As Boolean = False
      Select Case (InvokeKind And &H7000)
        Case &H1000
          notstatic = True
        Case &H5000
          setter = True
        Case &H6000
          setter = True
        Case &H7000
          setter = True
        Case 0
        Case &H4000
      End Select
      ' Shapes &H5000 to &H7000 pass True as the last _SearchCriteria argument; &H1000 suppresses
      ' the mismatch exception at the end.
      Dim sc As New _SearchCriteria(ts, Names, False, setter)
      Dim candidatefound As Boolean = False
      While types.Count > 0

        t = DirectCast(types.Dequeue, Type)

        Dim mis() As MemberInfo = sc.Search(t, MemberName, bf)

        If sc.AnyPossible Then candidatefound = True

        Dim mi As MemberInfo
        If mis IsNot Nothing AndAlso mis.Length > 0 Then

          mi = sc.FindBest(mis)
          ' Candidates exist but none fits: the search stops here rather than trying base
          ' interfaces.
          If mi Is Nothing Then Exit While

          ' Found a match, use it.
          Return New NetMemberImpl(factoryimpl_, t, typemap_, mi, False)

        ElseIf (bf And BindingFlags.CreateInstance) <> 0 Then

          ' Try finding the constructor
          Dim mic() As MemberInfo = t.GetConstructors()

          mi = sc.FindBest(mic)
          If mi Is Nothing Then Exit While

          Return New NetMemberImpl(factoryimpl_, t, typemap_, mi, False)
        ElseIf (MemberName = "") Then

          ' Try getting the default member
          Dim mid() As MemberInfo = t.GetDefaultMembers()

          mi = sc.FindBest(mid)
          ' No fitting default member: skip the NoParamMember fallback and go on to base
          ' interfaces.
          If mi Is Nothing Then GoTo nextstep

          Return New NetMemberImpl(factoryimpl_, t, typemap_, mi, False)

        End If
        'Look for Member Named "" and try it as a faallback
        Dim dtype As Type = Nothing
        ' NoParamMember supplies a member and, through dtype, the type of what it yields; that
        ' type's default member is resolved with the same argument types, and the returned member
        ' records defmi as MemberInfo1.
        Dim defmi As MemberInfo = factoryimpl_.NoParamMember(t, typemap_, bf, MemberName, dtype)
        If defmi IsNot Nothing Then
          Dim nmi As NetMemberImpl = Validate(dtype, "", bf, sc.Types, Names, InvokeKind, LateBound)
          ' Late binding found inside the recursion propagates to the caller.
          If LateBound Then Return Nothing
          If nmi IsNot Nothing Then
            nmi.MemberInfo1 = defmi
            Return nmi
          End If
        End If

nextstep:
        ' Only interfaces add base interfaces here, unlike the run-time search, which also does so
        ' for COM object types.
        If t.IsInterface Then
          For Each bi As Type In t.GetInterfaces
            If bi.IsVisible AndAlso Not IsComEventInterface(bi) Then
              types.Enqueue(bi)
            End If
          Next
        End If
        If isinterface AndAlso types.Count = 0 Then
          isinterface = False
          types.Enqueue(GetType([Object]))
          ' All .Net types are derived from [Object].
        End If
      End While
      If Not notstatic Then
        If candidatefound Then Throw New ArgumentException("Wrong number of parameters or a parameter type mismatch.")
      End If
      Return Nothing
    End Function

    ' Return true if type extends the indicated type
    Public Function IsA(ByVal typeimpl As NetTypeImpl) As Boolean
      ' Compares by VT first, so two wrappers with the same code always match. When either side
      ' has placeholders, only the placeholder-free types are compared and the typemaps must be
      ' identical, e.g. two List-over-proxy-0 wrappers match only if both typemaps are {5}.
      ' Otherwise plain assignability decides, with a last pass for imported coclass interfaces:
      ' the source passes if it implements any non-event interface that the coclass interface
      ' inherits.
      If typeimpl Is Nothing Then Return False
      If vt_ = typeimpl.VT() Then Return True
      Dim ttype As Type = typeimpl.type_
      Dim dttype As Type = typeimpl.deproxiedtype_

      ' Check to see if source type is deproxied and to see if
      ' target type is deproxied
      If type_ IsNot deproxiedtype_ OrElse ttype IsNot dttype Then

        ' Target needs to be assignable to the de-proxied target.
        If Not dttype.IsAssignableFrom(deproxiedtype_) Then Return False

        ' If target and typemap and assignable from source, then
        ' check typemap.  Otherwise ignore typemap.
        Return IsSameTypeMap(typeimpl.typemap_)

      End If
      If ttype.IsAssignableFrom(type_) Then Return True
      If Not ttype.IsImport OrElse Not IsCoClass(ttype) Then Return False

      ' target is a coclass interface, search the interfaces
      For Each tti As Type In ttype.GetInterfaces
        If Not IsComEventInterface(tti) AndAlso tti.IsAssignableFrom(type_) Then Return True
      Next
      Return False
    End Function

    Public Function AssemblyQualifiedName() As String
      If type_.IsGenericTypeDefinition Then
        Return type_.AssemblyQualifiedName
      End If
      Return DeproxyName(type_.AssemblyQualifiedName)
    End Function

    Public Function BoxedType() As NetBoxImpl
      ' Permission is checked against type_, but the boxed Type is the placeholder-free one.
      If Not factoryimpl_.IsTypeAllowed(type_) Then
        Throw New Exception(String.Format("Type {0} is not allowed.", type_.FullName))
      End If
      Return factoryimpl_.CreateBoxImpl(deproxiedtype_)
    End Function

    ''' <summary>
    ''' castop 0 converts the value, 1 and 2 hand it to the factory's Cast with True and False
    ''' respectively, and any other code returns Nothing. A Nothing value gives Nothing, and a value
    ''' already of the placeholder-free type returns the same box.
    ''' </summary>
    Public Function BoxCast(ByVal boximpl As NetBoxImpl, _
                            ByVal castop As Short) As NetBoxImpl
      Dim value As Object = NetBoxImpl.Value(boximpl)
      If value Is Nothing Then Return Nothing
      Dim actualtype As Type = value.GetType
      If actualtype Is deproxiedtype_ Then Return boximpl
      Select Case castop
        Case 0 'cNormal
          ' Converting to Nullable(Of T) converts to T, which is how a boxed Nullable(Of T) is
          ' stored anyway.
          Dim type2 As Type = NullableType
          If type2 Is Nothing Then
            type2 = deproxiedtype_
          Else
            If value Is Nothing Then Return Nothing
          End If

          'Try to get the conversion to happen through a late-bound
          'convert...if for example, the object implements IConvertable
          'this seems to be the only way to get that to work
          If boximpl.IsDynamic Then
            Try
              value = CTypeDynamic(value, type2)
              Return factoryimpl_.CreateBoxImpl(value)
            Catch
              'Ignore exception, try the other techniques
            End Try
          End If

          ' Enum.ToObject accepts integral values of any width, e.g. a Long 2 becomes the enum
          ' value 2.
          If type2.IsEnum Then
            value = System.Enum.ToObject(type2, value)
            Return factoryimpl_.CreateBoxImpl(value)
          End If
          ' Conversion operators are matched against the exact run-time type of the value.
          Dim mi As MethodInfo = GetConversionFromMethod(type2, actualtype)
          If mi IsNot Nothing Then
            Return factoryimpl_.CreateBoxImpl(mi.Invoke(Nothing, New [Object]() {value}))
          End If
          If type2.IsValueType Then
            ' IntPtr and UIntPtr do not implement IConvertible, so Convert.ChangeType cannot
            ' produce them; they are built from a 64-bit conversion instead.
            If type2 Is GetType(IntPtr) Then
              value = New IntPtr(CLng(value))
            ElseIf type2 Is GetType(UIntPtr) Then
              value = New UIntPtr(CULng(value))
            Else
              value = System.Convert.ChangeType(value, type2)
            End If
            Return factoryimpl_.CreateBoxImpl(value)
          Else
            Return factoryimpl_.CreateBoxImpl(factoryimpl_.Cast(value, type2, typemap_, actualtype, True))
          End If
        Case 1 'cInherits
          Return factoryimpl_.CreateBoxImpl(factoryimpl_.Cast(value, deproxiedtype_, typemap_, actualtype, True))
        Case 2 'cImplements
          Return factoryimpl_.CreateBoxImpl(factoryimpl_.Cast(value, deproxiedtype_, typemap_, actualtype, False))
      End Select
      Return Nothing 'cIsObject
    End Function

    Public Sub RedimArray(ByVal boximpl As NetBoxImpl, ByRef Lengths() As Integer)
      Dim value As Object = NetBoxImpl.Value(boximpl)
      ' Builds a fresh array of the placeholder-free element type with the requested lengths, then
      ' copies as many elements as the smaller array holds, visiting old indices with the first
      ' dimension changing fastest and writing each to the same index in the new array. E.g. an
      ' old 2x2 array is visited (0,0), (1,0), (0,1), (1,1). The same index tuple serves both
      ' arrays, so the new array must have the old rank. A Nothing value simply receives the new
      ' array.
      Dim carr As Array = System.Array.CreateInstance(deproxiedtype_, Lengths)
      If value IsNot Nothing Then
        Dim oarr As Array = DirectCast(value, Array)
        Dim copylen As Integer = carr.Length
        Dim len As Integer = oarr.Length
        If len < copylen Then copylen = len
        Dim rank As Integer = oarr.Rank
        Dim indices(rank - 1) As Integer
        For i As Integer = 1 To copylen
          carr.SetValue(oarr.GetValue(indices), indices)
          For j As Integer = 0 To rank - 1
            If indices(j) < oarr.GetUpperBound(j) Then
              indices(j) += 1
              Exit For
            Else
              indices(j) = 0
            End If
          Next
        Next
      End If
      boximpl.SetValue(carr)
    End Sub

    Private Sub ArrayCopy(ByVal a2 As Array, ByVal a As Array, ByVal len As Integer)
    End Sub

    ' Retrieve or create boximpl storage that will hold a value which
    ' can handle add event and remove event operations.
    Public Function ManageNetDelegates(ByRef boximpl As NetBoxImpl, ByVal ComDelegate As IntPtr, ByVal EventBoxImpl As NetBoxImpl) As NetBoxImpl
      ' The box holds a dictionary from (type_, COM delegate pointer) to a wrapper; a Nothing box
      ' is replaced by a new one through the ByRef parameter. Repeated calls with the same pointer
      ' return the same wrapper, and EventBoxImpl is read only when a new wrapper is made.
      Dim dic As Dictionary(Of _DelegateTarget, _DelegateWrapper) = Nothing
      If boximpl Is Nothing Then
        dic = New Dictionary(Of _DelegateTarget, _DelegateWrapper)
        boximpl = factoryimpl_.CreateBoxImpl(dic)
      Else
        dic = DirectCast(NetBoxImpl.Value(boximpl), Dictionary(Of _DelegateTarget, _DelegateWrapper))
      End If
      Dim key As New _DelegateTarget(type_, ComDelegate)
      Dim dw As _DelegateWrapper = Nothing
      If Not dic.TryGetValue(key, dw) Then
        Dim netEvent As Object = NetBoxImpl.Value(EventBoxImpl)
        dw = New _DelegateWrapper(factoryimpl_, key, netEvent)
        dic.Add(key, dw)
      End If
      Return factoryimpl_.CreateBoxImpl(dw)
    End Function

    ' Return a netarraytype implementation based on this Net type and
    ' the provided rank.
    Public Function CreateArrayNetTypeImpl(ByVal Rank As Integer) As NetTypeImpl
      ' Uses type_, not the placeholder-free type, so placeholders stay in the element type; rank
      ' 1 again uses the vector form.
      Dim arrtype As Type = If(Rank = 1, type_.MakeArrayType(), type_.MakeArrayType(Rank))
      Return factoryimpl_.GetNetTypeImpl(arrtype)
    End Function

    Public Function LookupName() As String
      Return lookupname_
    End Function

    Public Function NullableVT() As Integer
      InitNullableInfo()
      Return nullablevt_
    End Function

    Public Function GetEventInfo(ByVal EventName As String) As NetBoxImpl
      ' Searches type_ case-insensitively for a public event, then each visible interface it
      ' implements, taking the first match. A found event the factory does not permit throws; when
      ' nothing is found, Nothing is passed to CreateBoxImpl.
      Dim bindingFlags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.[Public] Or BindingFlags.FlattenHierarchy
      Dim evinfo As EventInfo = type_.GetEvent(EventName, bindingFlags)
      If evinfo Is Nothing Then
        ' GetEvent of an Interface doesn't pick up the base Interface
        Dim types() As Type = type_.GetInterfaces
        For Each bi As Type In types
          If bi.IsVisible Then
            evinfo = bi.GetEvent(EventName, bindingFlags)
            If evinfo IsNot Nothing Then Exit For
          End If
        Next
      End If
      If evinfo IsNot Nothing AndAlso Not factoryimpl_.IsMemberAllowed(type_, evinfo) Then
        Throw New Exception("Event not allowed")
      End If
      Return factoryimpl_.CreateBoxImpl(evinfo)
    End Function

    ' IsInterface
    Public Function IsInterface() As Boolean
      Return type_.IsInterface
    End Function

    Public Function GetInterface(ByVal Index As Integer) As NetTypeImpl
      ' Index is into type_.GetInterfaces(); out of range gives Nothing. The interface wrapper is
      ' created without a typemap.
      If Index < 0 OrElse Index >= type_.GetInterfaces.Length Then Return Nothing
      Return factoryimpl_.FindOrCreateNetTypeImpl(type_.GetInterfaces()(Index), Nothing)
    End Function

    ' Get a nested type from a type
    Public Function GetNestedType(ByVal TypeName As String) As NetTypeImpl
      Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Public
      Dim ntype As Type = type_.GetNestedType(TypeName, bf)
      If ntype Is Nothing Then Return Nothing
      Dim t As Type = type_

      ' Handle generics like Class1(Of Integer).Class2 where Class2 is generic
      If ntype.IsGenericTypeDefinition AndAlso t.IsGenericType AndAlso Not t.IsGenericTypeDefinition Then
        ' A nested type of a generic class is itself a generic definition over the outer class's
        ' parameters, so it is closed with the outer type's arguments.
        Dim ta() As Type = type_.GetGenericArguments()
        ntype = ntype.MakeGenericType(ta)
      End If

      If Not factoryimpl_.IsTypeAllowed(ntype) Then
        Throw New Exception(String.Format("Type {0} is not allowed.", ntype.FullName))
      End If
      ' The nested wrapper inherits this wrapper's typemap.
      Return factoryimpl_.FindOrCreateNetTypeImpl(ntype, typemap_)
    End Function

    Public Function EnumVT() As Integer
      Return enumvt_
    End Function

    ''' <summary>
    ''' vts(0) and typeimpls(0) describe the return, and entry i the parameter i - 1. Types without
    ''' Invoke give False. A Sub delegate needs vts(0) = 0; a Function's return type must accept the
    ''' mapped type. Parameters are checked the other way round: the supplied type must accept the
    ''' delegate's parameter. E.g. for a delegate Sub(s As String), vts must have two entries, the
    ''' first 0.
    ''' </summary>
    Public Function ValidateDelegate(ByVal typeimpls() As NetTypeImpl, ByVal vts() As Integer) As Boolean
      Dim [invoke] As MethodInfo = type_.GetMethod("Invoke")
      If [invoke] Is Nothing Then Return False
      If Not factoryimpl_.IsTypeAllowed([invoke].DeclaringType) Then
        Throw New Exception(String.Format("Type {0} is not allowed.", [invoke].DeclaringType.FullName))
      End If
      Dim pis() As ParameterInfo
      If [invoke].ReturnType Is GetType(Void) Then
        If vts(0) <> 0 Then Return False
      Else
        Dim retype As Type = typeimpls(0).MapType(vts(0), typemap_)
        If Not NetTypeImpl.IsAssignableFrom([invoke].ReturnType, retype) Then Return False
      End If
      pis = [invoke].GetParameters()
      If vts.Length - 1 <> pis.Length Then
        Return False
      End If

      For i As Integer = 1 To UBound(vts)
        Dim t As Type = typeimpls(i).MapType(vts(i), typemap_)
        If Not NetTypeImpl.IsAssignableFrom(t, pis(i - 1).ParameterType) Then Return False
      Next
      Return True
    End Function

    ' Generate a short string giving the parent names
    ' of the type.  i.e. parents.typename.  Resolve any
    ' conflicts in type names.
    Public Function VBName() As String
      ' SetRealnames runs with this typemap before AdjustedTypeName builds the name, using fresh
      ' empty import definitions.
      factoryimpl_.SetRealnames(typemap_)
      Dim id As New ImportDefs("", False)
      Return factoryimpl_.AdjustedTypeName(type_, typemap_, id, 0, True, True)
    End Function


    ' Set boximpl to the nullable version of the already-boxed type.
    Public Sub WrapAsNullable(ByVal boximpl As NetBoxImpl)
      Dim value As Object = NetBoxImpl.Value(boximpl)
      ' Constructs type_ with the current value as the single constructor argument, which succeeds
      ' for Nullable(Of T) when the box holds a T.
      value = type_.InvokeMember("", BindingFlags.CreateInstance, Nothing, Nothing, New Object() {value})
      boximpl.SetValue(value)
    End Sub

    Public Function NetKind() As Short
      ' 2 for Nullable(Of T), 1 for other value types, 0 for reference types; the nullable test
      ' comes first because Nullable(Of T) is also a value type.
      If NullableType IsNot Nothing Then Return 2
      If type_.IsValueType Then Return 1
      Return 0
    End Function

    Public Function IsConvertableFrom(ByVal typeimpl As NetTypeImpl) As Boolean
      Dim result As Boolean = False
      'First time this is used for this Type...we do some reflection to cache the information for future use
      If Not isconvertablefromdict_.TryGetValue(typeimpl.type_, result) Then
        result = IsConvertableFrom(type_, typeimpl.type_)
        isconvertablefromdict_(typeimpl.type_) = result
      End If
      Return result
    End Function

    Public Function ValidateMonadicOp(ByVal Opnum As Integer) As NetMemberImpl
      Dim opname As String = Nothing
      Select Case Opnum
        Case NetMonadicOp.Pos
          opname = "op_UnaryPlus"
        Case NetMonadicOp.Neg
          opname = "op_UnaryNegation"
        Case NetMonadicOp.Not
          opname = "op_OnesComplement"
        Case Else
          Return Nothing
      End Select
      ' Only unary plus, negation and Not are supported; other op numbers give Nothing. The
      ' operator must be declared public, static and special-name on type_.
      Dim mi As MethodInfo = type_.[GetMethod](opname)
      If mi Is Nothing OrElse Not mi.IsPublic OrElse Not mi.IsSpecialName OrElse Not mi.IsStatic Then Return Nothing
      Return New NetMemberImpl(factoryimpl_, type_, typemap_, mi, False)
    End Function

    ''' <summary>
    ''' An exact parameter match with either operand type is worth 10000 and a merely assignable one
    ''' 100, regardless of position. E.g. with type1 Money and type2 Integer, parameters (Money,
    ''' Integer) score 20000 and (Object, Integer) score 10100.
    ''' </summary>
    Private Shared Function CalcScore(ByVal pis() As ParameterInfo, ByVal type1 As Type, ByVal type2 As Type) As Integer
      Dim score As Integer = 0
      For Each pi As ParameterInfo In pis
        If pi.ParameterType Is type1 OrElse pi.ParameterType Is type2 Then
          score += 10000
        ElseIf NetTypeImpl.IsAssignableFrom(pi.ParameterType, type1) OrElse NetTypeImpl.IsAssignableFrom(pi.ParameterType, type2) Then
          score += 100
        End If
      Next
      Return score
    End Function

    Public Function ValidateDyadicOp(ByVal Opnum As Integer, ByVal typeimpl As NetTypeImpl, ByVal VT As Integer) As NetMemberImpl
      Dim opname As String = Nothing
      Select Case Opnum
        Case NetDyadicOp.Pow
          opname = "op_Exponent"
        Case NetDyadicOp.Mul
          opname = "op_Multiply"
        Case NetDyadicOp.Div
          opname = "op_Division"
        Case NetDyadicOp.IDv
          opname = "op_IntegerDivision"
        Case NetDyadicOp.Mod
          opname = "op_Modulus"
        Case NetDyadicOp.Add
          opname = "op_Addition"
        Case NetDyadicOp.Sub
          opname = "op_Subtraction"
        Case NetDyadicOp.Shl
          opname = "op_LeftShift"
        Case NetDyadicOp.Shr
          opname = "op_RightShift"
        Case NetDyadicOp.Lt
          opname = "op_LessThan"
        Case NetDyadicOp.Le
          opname = "op_LessThanOrEqual"
        Case NetDyadicOp.Gt
          opname = "op_GreaterThan"
        Case NetDyadicOp.Ge
          opname = "op_GreaterThanOrEqual"
        Case NetDyadicOp.Eq
          opname = "op_Equality"
        Case NetDyadicOp.Ne
          opname = "op_Inequality"
        Case NetDyadicOp.And
          opname = "op_BitwiseAnd"
        Case NetDyadicOp.Or
          opname = "op_BitwiseOr"
        Case NetDyadicOp.Xor
          opname = "op_ExclusiveOr"
        Case NetDyadicOp.Cat
          opname = "op_Concatenate"
        Case NetDyadicOp.Like
          opname = "op_Like"
        Case Else
          Return Nothing
      End Select
      ' Scores every two-parameter operator of the requested name declared on this type, then on
      ' the other operand's type, replacing the choice only on a strictly higher score. Ties
      ' therefore go to this type, and an operator whose parameters fit neither operand (score 0)
      ' is never chosen. The member is built with the type and typemap of the wrapper that
      ' declares it.
      Dim type1 As Type = typeimpl.type_
      Dim score As Integer = 0
      Dim type As NetTypeImpl = Nothing
      Dim mi As MethodInfo = Nothing
      Dim mis() As MethodInfo = type_.GetMethods(BindingFlags.[Static] Or BindingFlags.Public Or BindingFlags.InvokeMethod)
      For Each _mi As MethodInfo In mis
        If _mi.IsSpecialName AndAlso _mi.Name = opname Then
          Dim pis() As ParameterInfo = _mi.GetParameters()
          If pis.Length = 2 Then
            Dim newscore As Integer = CalcScore(pis, type_, type1)
            If newscore > score Then
              score = newscore
              type = Me
              mi = _mi
            End If
          End If
        End If
      Next
      mis = type1.GetMethods(BindingFlags.[Static] Or BindingFlags.Public Or BindingFlags.InvokeMethod)
      For Each _mi As MethodInfo In mis
        If _mi.IsSpecialName AndAlso _mi.Name = opname Then
          Dim pis() As ParameterInfo = _mi.GetParameters()
          If pis.Length = 2 Then
            Dim newscore As Integer = CalcScore(pis, type_, type1)
            If newscore > score Then
              score = newscore
              type = typeimpl
              mi = _mi
            End If
          End If
        End If
      Next
      If mi Is Nothing Then Return Nothing
      Return New NetMemberImpl(factoryimpl_, type.type_, type.typemap_, mi, False)
    End Function

  End Class
End Namespace
