' Acts as the host-side factory that turns .NET types, values, assemblies, delegates and COM
' objects into NetBoxImpl and NetTypeImpl wrappers for a script host, and decides which types and
' members scripts may reach. Most conversions go through ComCallbackImpl, attached with
' AttachCallbackImpl after CreateAppDomain has set appdomain_. Access checks first apply fixed
' visibility rules, then call Initialize, which reads optional host delegates from initdata_ once.
' Where no delegate is set, the checks fall back to looking for a GUID-keyed scriptable attribute,
' with results cached per type and per assembly. Events raised on the creating thread are queued
' and then run one at a time by FirePendingEvent.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Dynamic
Imports System.Linq.Expressions
Imports FendaLin.VBConverter
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace FendaLin.Basic
<Guid("D835F84A-CAE5-482b-895F-91A3CCF9E998")> _
Public Class NetFactoryImpl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Returned by the NetUtil property and used by GetAssemblyName, which calls
    ''' NetUtil.AdjustedAssemblyName.
    ''' </summary>
    Private netutil_ As NetUtil
    Friend ReadOnly Property [NetUtil]() As NetUtil
        Get
            Return netutil_
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until AttachCallbackImpl runs, so type lookup, aliasing, delegate creation and
    ''' module casts all need that call first.
    ''' </summary>
    Private callbackimpl_ As ComCallbackImpl

    ''' <summary>
    ''' Set only by CreateAppDomain, which must run before AttachCallbackImpl or the
    ''' assembly-compiled DLL methods, because those dereference it.
    ''' </summary>
    Private appdomain_ As _AppDomain
    Friend ReadOnly Property [AppDomain]() As _AppDomain
        Get
            Return appdomain_
        End Get
    End Property

    ''' <summary>
    ''' Keys are compared case-insensitively, so "integer" and "Integer" name the same alias;
    ''' CreateAliasNetType fills it and VBAlias reads it.
    ''' </summary>
    Private vbaliases_ As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Records the thread that constructed the factory; EnqueueEvent drops events whose thread id
    ''' differs from it.
    ''' </summary>
    Private threadid_ As Integer = Thread.CurrentThread.ManagedThreadId

    ''' <summary>
    ''' Shared by all factories and keyed by assembly, so every assembly is scanned for the
    ''' scriptable attribute once per process.
    ''' </summary>
    Private Shared scriptableassembcache_ As New Dictionary(Of Assembly, Boolean)
    ''' <summary>
    ''' GetInitData hands this table out so the host can fill it before the first check; Initialize
    ''' reads it once and then sets it to Nothing.
    ''' </summary>
    Private initdata_ As New Hashtable
    Private isdynamicallowed_ As Func(Of Type, String, Boolean)
    Private allowbuiltin_ As Func(Of String, Boolean)
    Private allowmember_ As Func(Of Type, MemberInfo, Boolean)
    Private allowtype_ As Func(Of Type, Boolean)

    Private throwterminatedexception_ As Action(Of Exception)

    ''' <summary>
    ''' Eight slots, indexed by the digit that ends a proxy type's name, hold the display name that
    ''' AdjustedTypeName reports for that proxy.
    ''' </summary>
    Private realnames_(0 To 7) As String

    ''' <summary>
    ''' Caches the final AllowTypeHelper2 verdict per type until ClearCaches runs.
    ''' </summary>
    Private allowedtypes_ As New Dictionary(Of Type, Boolean)
    ''' <summary>
    ''' Holds the types whose check is in progress; AllowType treats a type found here as allowed,
    ''' which ends cycles between types.
    ''' </summary>
    Private allowtypebusy_ As New Dictionary(Of Type, Boolean)
    ''' <summary>
    ''' While set, any re-entrant AllowMember call returns False instead of recursing.
    ''' </summary>
    Private allowmemberbusy_ As Boolean

    Private cleanupthread_ As Thread

    Public Sub New(ByVal netutil As NetUtil)
        MyBase.New()
        netutil_ = netutil
    End Sub

    ''' <summary>
    ''' Builds the Visual Basic spelling of a type name. Proxies map to their recorded real name,
    ''' arrays and ByRef types recurse on the element, and generics are rewritten from CLR backtick
    ''' form to "(Of ...)". When usevbalias is set, the name may also be replaced by an alias.
    ''' </summary>
    Friend Function AdjustedTypeName(ByVal t As Type, ByVal typemap() As Integer, ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal usevbalias As Boolean, ByVal fixnested As Boolean) As String
        Dim rf As String
        If GetType(_TypeProxy).IsAssignableFrom(t) Then
            ' The last character of the proxy type's name is read as a slot number, so a name
            ' ending in "3" reports realnames_(3).
            Dim slot As Integer = CInt(t.Name.Substring(t.Name.Length - 1))
            rf = realnames_(slot)
        ElseIf t.IsArray Then
            ' One comma per extra dimension; a rank-2 Int32 array with usevbalias off becomes
            ' "System.Int32(,)".
            rf = AdjustedTypeName(t.GetElementType, typemap, importdefs, flags, usevbalias, fixnested) + "(" + StrDup(t.GetArrayRank - 1, ",") + ")"
        ElseIf t.IsByRef Then
            rf = AdjustedTypeName(t.GetElementType, typemap, importdefs, flags, usevbalias, fixnested)
        Else
            ' FullName is Nothing for some open generic types, so Name is used for them.
            Dim tn As String = If(t.FullName, t.Name) 'special handling for 'nested types in a class
            If fixnested AndAlso t.IsNested Then tn = Replace(tn, "+", ".")
            If Not t.IsGenericType Then
                ' The swap happens after tn is set, so it only changes which NetTypeImpl the alias
                ' lookup finds, not the fallback name.
                If t Is GetType(System.Diagnostics.Debug) Then t = GetType(_Debug)
                If Not usevbalias Then
                    rf = tn
                Else
                    Dim impl = FindNetTypeImpl(t, typemap)
                    If impl IsNot Nothing Then
                        Dim va = impl.VBAlias
                        ' A registered non-empty VB alias wins outright and skips importdefs
                        ' aliasing and the flag prefix.
                        If Not String.IsNullOrEmpty(va) Then
                            rf = va
                            Return rf
                        End If
                    End If
                    ' Bit &H8000000 of flags prefixes the result with "@"; otherwise the name goes
                    ' through importdefs.UseAlias with the callback.
                    rf = If((flags And &H8000000) = 0, "", "@") & importdefs.UseAlias(callbackimpl_.callback_, tn)
                End If
            Else
                ' For "System.Collections.Generic.List`1[[System.Int32, ...]]", j points at the
                ' backtick and n is moved past the arity digits.
                Dim j As Integer = InStr(tn, "`")
                If j > 0 Then
                    Dim n As Integer = j + 1
                    Do While Mid(tn, n, 1) >= "0" AndAlso Mid(tn, n, 1) <= "9"
                        n += 1
                    Loop
                    Dim sfx As String = ""
                    ' Text between the arity digits and the first "[" belongs to a type nested in
                    ' a generic type, for example "+Inner", and is kept with "+" turned into ".".
                    Dim k As Integer = InStr(n, tn, "[")
                    If k > 0 Then
                        sfx = Replace(Mid(tn, n, k - n), "+", ".")
                    End If
                    tn = Left(tn, j - 1)
                    Dim g() As Type = t.GetGenericArguments()
                    tn = tn + "(Of "
                    For i As Integer = 0 To UBound(g)
                        If i > 0 Then tn = tn + ", "
                        ' For open definitions the parameter's own name is used, so List`1 becomes
                        ' "System.Collections.Generic.List(Of T)"; closed arguments are converted
                        ' recursively, giving "System.Collections.Generic.List(Of System.Int32)".
                        If t.IsGenericTypeDefinition OrElse g(i).IsGenericTypeDefinition Then   'handle nested generic functions inside generic classes
                            tn = tn + g(i).Name
                        Else
                            tn = tn + AdjustedTypeName(g(i), typemap, importdefs, flags, usevbalias, fixnested)
                        End If
                    Next
                    tn = tn + ")" + sfx
                End If
                If Not usevbalias Then
                    rf = tn
                Else
                    rf = importdefs.UseAlias(callbackimpl_.callback_, tn)
                End If
            End If
        End If
        Return rf
    End Function

    ''' <summary>
    ''' Converts value, whose runtime type is t1, to the target type t. Values that are already
    ''' assignable pass through unchanged. Delegate targets are wrapped through IDispatch, and COM
    ''' objects are tried as module proxies and then as COM interfaces. Any other case returns
    ''' Nothing, or throws when ThrowError is set.
    ''' </summary>
    Friend Function Cast(ByVal value As Object, ByVal t As Type, ByVal typemap() As Integer, ByVal t1 As Type, ByVal ThrowError As Boolean) As Object
        ' The source type must pass the access check before any conversion is tried, even when it
        ' is already assignable.
        If Not IsTypeAllowed(t1) Then
            Throw New System.Exception(String.Format("Type {0} is not allowed.", t1.FullName))
        End If
        If NetTypeImpl.IsAssignableFrom(t, t1) Then
            Return value
        End If

        ' special handling for delegates for classes implementing IDispatch, so that they will be Invoked as a function with the results returned.
        If NetTypeImpl.IsDelegate(t) Then
            ' The IDispatch pointer is released once CreateNetDelegate returns, so
            ' CreateNetDelegate must take its own reference if it keeps the pointer.
            Dim dispatch As IntPtr = Marshal.GetIDispatchForObject(value)
            Dim deleg As NetBoxImpl = CreateNetDelegate(dispatch, t)
            Marshal.Release(dispatch)
            If deleg IsNot Nothing Then
                Dim dw As _DelegateWrapper = TryCast(deleg.GetValueRaw, _DelegateWrapper)
                If dw IsNot Nothing Then Return dw.GetDelegate
            End If
        End If

        If t1.IsCOMObject Then
            ' A class target is replaced by its first implemented interface so that a COM
            ' interface can be requested; interface targets are kept as they are.
            If Not t.IsInterface Then
                Dim ti() As Type = t.GetInterfaces()
                If ti IsNot Nothing AndAlso ti.Length >= 1 Then
                    t = ti(0)
                End If
            End If
            Dim o As Object = ModuleCast(value, t, typemap, False)
            If o IsNot Nothing Then Return o
            Try
                ' Asking for the interface only probes whether the COM object supports t; the
                ' pointer is released at once, and on success the original value is returned.
                Marshal.Release(Marshal.GetComInterfaceForObject(value, t))
            Catch
                If ThrowError Then Throw
                value = Nothing
            End Try
            Return value
        End If
        If ThrowError Then Throw New InvalidCastException
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the value into an existing box, or creates a new box when there is none and the value
    ''' is not Nothing; the box is passed ByRef so the caller's array slot receives the new box.
    ''' </summary>
    Private Sub CopyBack(ByRef boximpl As NetBoxImpl, ByVal value As Object)
        If boximpl IsNot Nothing Then
            boximpl.SetValue(value)
        ElseIf value IsNot Nothing Then
            boximpl = CreateBoxImpl(value)
        End If
    End Sub

    ''' <summary>
    ''' Writes changed argument values back into their boxes after a call. Bit i of byrefs marks
    ''' parameter i as ByRef, and for extension calls the values array carries the instance at index
    ''' 0, so value i+1 belongs to box i.
    ''' </summary>
    Friend Sub CopyBack(ByVal boximpls() As NetBoxImpl, ByVal values() As Object, ByVal byrefs As Integer, ByVal extension As Boolean)
        ' A Nothing or empty values array means nothing came back from the call, so nothing is
        ' written.
        If values Is Nothing OrElse values.Length = 0 Then Exit Sub
        Dim idxoffset As Integer = If(extension, 1, 0)
        For i As Integer = 0 To If(boximpls Is Nothing, -1, UBound(boximpls))
            ' Only indexes 0 to 31 fit in the Integer mask; for example byrefs = 5 (bits 0 and 2)
            ' copies boxes 0 and 2, and boxes past index 31 are always copied.
            If i <= 31 AndAlso (byrefs And (1 << i)) = 0 Then Continue For
            'always copy back byrefs
            If boximpls(i) IsNot Nothing Then
                Try
                    ' A failure while writing one box is ignored so the remaining boxes are still
                    ' copied.
                    CopyBack(boximpls(i), values(i + idxoffset))
                Catch
                    'claims to not allow ref bool with default() 
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces any earlier wrapper; AttachCallbackImpl and the DLL load and unload methods use
    ''' whichever wrapper was created last.
    ''' </summary>
    Friend Function CreateAppDomain(ByVal appdom As System.AppDomain) As _AppDomain
        appdomain_ = New _AppDomain(Me, appdom)
        Return appdomain_
    End Function

    Friend Function CreateBoxImpl(ByVal value As Object) As NetBoxImpl
        ' Nothing is not boxed, so callers receive Nothing rather than an empty box.
        If value Is Nothing Then Return Nothing
        Return New NetBoxImpl(Me, value)
    End Function

    Friend Function CreateBoxImpl(ByVal ex As Exception, ByVal useInner As Boolean) As NetBoxImpl
        Return New NetBoxImpl(Me, ex, useInner)
    End Function

    ''' <summary>
    ''' Resolves the NetTypeImpl for the delegate type (without a typemap), then asks the callback
    ''' to build a delegate over the COM pointer; the result is Nothing if the callback returns
    ''' something other than a NetBoxImpl.
    ''' </summary>
    Friend Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal t As Type) As NetBoxImpl
        Dim ci As ComCallbackImpl = GetCallbackImpl()
        Dim timpl As NetTypeImpl = FindOrCreateNetTypeImpl(t, Nothing)
        Return TryCast(ci.CreateNetDelegate(ComDelegate, timpl), NetBoxImpl)
    End Function

    ''' <summary>
    ''' Arrays of rank 1 to 6 whose element type already has a NetTypeImpl, and whose element VT has
    ''' neither bit of &amp;H9000000 set, get a VT made of the element VT with the rank in bits 28
    ''' and above. For example rank 2 ORs in &amp;H20000000. All other types are keyed by
    ''' LookupName.
    ''' </summary>
    Friend Function CreateTypeImpl(ByVal t As Type, ByVal typemap() As Integer) As NetTypeImpl
        Dim vt As Integer
        If t.IsArray AndAlso t.GetArrayRank > 0 AndAlso t.GetArrayRank < 7 Then
            Dim eimpl As NetTypeImpl = FindNetTypeImpl(t.GetElementType, typemap)
            If eimpl IsNot Nothing AndAlso (eimpl.VT And &H9000000) = 0 Then
                vt = eimpl.VT Or (t.GetArrayRank << 28)
                Return New NetTypeImpl(Me, t, vt, Nothing)
            End If
        End If
        Return New NetTypeImpl(Me, t, typemap, LookupName(t, typemap))
    End Function

    ''' <summary>
    ''' Captures a wrapped delegate and its arguments so the call can run later from
    ''' FirePendingEvent.
    ''' </summary>
    Private Class PendingEvent
        Private dw_ As _DelegateWrapper
        Private Args_() As Object
        Sub New(ByVal dw As _DelegateWrapper, ByVal Args() As Object)
            dw_ = dw
            Args_ = Args
        End Sub
        Sub Invoke()
            dw_.InvokeImpl(Args_)
        End Sub
    End Class

    ''' <summary>
    ''' The lock is Shared while each factory has its own queue, so enqueueing and dequeueing across
    ''' all factories serialize on one lock.
    ''' </summary>
    Private Shared pendingeventslock_ As New Object
    Private pendingevents_ As New Queue(Of PendingEvent)

    ''' <summary>
    ''' Events reported for any thread other than the constructing one are silently dropped.
    ''' </summary>
    Friend Sub EnqueueEvent(ByVal threadid As Integer, ByVal dw As _DelegateWrapper, ByVal Args() As Object)
        If threadid <> threadid_ Then Return
        Dim evt As New PendingEvent(dw, Args)
        SyncLock pendingeventslock_
            pendingevents_.Enqueue(evt)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Looks a type up in the callback's registry by its LookupName key, so the same type with a
    ''' different typemap is a different entry.
    ''' </summary>
    Friend Function FindNetTypeImpl(ByVal t As Type, ByVal typemap() As Integer) As NetTypeImpl
        Dim name As String = LookupName(t, typemap)
        Return GetCallbackImpl().FindNetTypeImpl(name)
    End Function

    Friend Function FindOrCreateNetTypeImpl(ByVal t As Type, ByVal typemap() As Integer) As NetTypeImpl
        Dim impl As NetTypeImpl = FindNetTypeImpl(t, typemap)
        If impl IsNot Nothing Then Return impl
        Return CreateTypeImpl(t, typemap)
    End Function

    Friend Function GetCallbackImpl() As ComCallbackImpl
        Return callbackimpl_
    End Function

    ''' <summary>
    ''' Array types are built fresh on each call from the element's NetTypeImpl with the rank in the
    ''' high bits; non-array types are found or created without a typemap.
    ''' </summary>
    Friend Function GetNetTypeImpl(ByVal t As Type) As NetTypeImpl
        If Not t.IsArray Then
            Return FindOrCreateNetTypeImpl(t, Nothing)
        End If
        ' Rank is limited because it is stored from bit 28 upward in the VT.
        If t.GetArrayRank() > 7 Then
            Throw New Exception("Type has too many indicies.")
        End If
        Dim eimpl As NetTypeImpl = GetNetTypeImpl(t.GetElementType)
        Dim vt As Integer = eimpl.VT Or If(t.GetArrayRank() <= 7, t.GetArrayRank() << 28, 0)
        Return New NetTypeImpl(Me, t, vt, Nothing)
    End Function

    ''' <summary>
    ''' Hands out the next proxy type and records realname in the slot that proxyindex held before
    ''' the call, since GetNextProxyType receives proxyindex ByRef and may change it.
    ''' </summary>
    Friend Function GetProxyType(ByVal realname As String, ByVal lookup As Boolean, ByRef proxyindex As Integer) As Type
        If Not lookup Then Return Nothing
        Dim slot As Integer = proxyindex
        Dim t As Type = _TypeProxy.GetNextProxyType(proxyindex)
        ' When the proxy source returns Object instead of a proxy, no slot is written.
        If t IsNot GetType(Object) Then realnames_(slot) = realname
        Return t
    End Function

    ''' <summary>
    ''' Loads the optional host policy delegates once. A missing key simply leaves that delegate
    ''' Nothing, which makes the matching check fall back to the attribute rules. An error part way
    ''' through leaves the delegates read so far in place. Setting initdata_ to Nothing at the end
    ''' turns every later call into an immediate exit.
    ''' </summary>
    Private Sub Initialize()
        If initdata_ Is Nothing Then Exit Sub
        Try
            allowbuiltin_ = DirectCast(initdata_("AllowBuiltin"), Func(Of String, Boolean))
            allowmember_ = DirectCast(initdata_("AllowMember"), Func(Of Type, MemberInfo, Boolean))
            allowtype_ = DirectCast(initdata_("AllowType"), Func(Of Type, Boolean))
            isdynamicallowed_ = DirectCast(initdata_("IsDynamicAllowed"), Func(Of Type, String, Boolean))
            throwterminatedexception_ = DirectCast(initdata_("ThrowTerminatedException"), Action(Of Exception))
            ' When the host supplies SetCallbacks, it receives this factory's own four check
            ' methods so that host code can apply the same rules.
            Dim setcallbacks As Action(Of Hashtable) = DirectCast(initdata_("SetCallbacks"), Action(Of Hashtable))
            If setcallbacks IsNot Nothing Then
                Dim ht As New Hashtable()
                ht.Add("IsBuiltinAllowed", New Func(Of String, Boolean)(AddressOf IsBuiltinAllowed))
                ht.Add("IsMemberAllowed", New Func(Of Type, MemberInfo, Boolean)(AddressOf IsMemberAllowed))
                ht.Add("IsResultAllowed", New Func(Of Type, Boolean)(AddressOf IsResultAllowed))
                ht.Add("IsTypeAllowed", New Func(Of Type, Boolean)(AddressOf IsTypeAllowed))
                setcallbacks.Invoke(ht)
            End If
        Catch
        End Try
        initdata_ = Nothing
    End Sub

    Friend Function IsDynamicAllowed(ByVal type As Type, ByVal name As String) As Boolean
        Initialize()
        Return IsDynamicAllowed__(type, name)
    End Function

    Friend Function IsBuiltinAllowed(ByVal name As String) As Boolean
        Initialize()
        Return AllowBuiltin(name)
    End Function

    ''' <summary>
    ''' Applies fixed visibility rules before the policy check: constructors, methods and fields
    ''' must be public, special-name members are rejected except operator methods named "op_...", a
    ''' property needs at least one public accessor, and nested types must be visible.
    ''' </summary>
    Friend Function IsMemberAllowed(ByVal type As Type, ByVal memberinfo As MemberInfo) As Boolean
        Select Case memberinfo.MemberType
            Case MemberTypes.Constructor
                If Not DirectCast(memberinfo, ConstructorInfo).IsPublic Then Return False
            Case MemberTypes.Method
                Dim mi = DirectCast(memberinfo, MethodInfo)
                If Not mi.IsPublic OrElse (mi.IsSpecialName AndAlso Not mi.Name.StartsWith("op_")) Then Return False
            Case MemberTypes.Field
                Dim fi = DirectCast(memberinfo, FieldInfo)
                If Not fi.IsPublic OrElse fi.IsSpecialName Then Return False
            Case MemberTypes.Property
                Dim pi = DirectCast(memberinfo, PropertyInfo)
                If pi.IsSpecialName Then Return False
                If (pi.GetGetMethod Is Nothing OrElse Not pi.GetGetMethod.IsPublic) AndAlso (pi.GetSetMethod Is Nothing OrElse Not pi.GetSetMethod.IsPublic) Then Return False
            Case MemberTypes.Event
                Dim ei = DirectCast(memberinfo, EventInfo)
                If ei.IsSpecialName Then Return False
            Case MemberTypes.NestedType
                Dim ti = DirectCast(memberinfo, Type)
                If Not ti.IsVisible Then Return False
        End Select
        Initialize()
        Return AllowMember(type, memberinfo)
    End Function

    ''' <summary>
    ''' COM objects that the callback reports as macro objects are accepted at once; the IUnknown
    ''' obtained for the check is released before the result is used.
    ''' </summary>
    Friend Function IsResultAllowed(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return True
        Dim type As Type = obj.GetType
        If type.IsCOMObject Then
            Dim iunk As IntPtr = Marshal.GetIUnknownForObject(obj)
            Dim ismacro As Boolean = callbackimpl_.IsMacroObject(iunk)
            Marshal.Release(iunk)
            If ismacro Then Return True
        End If
        Return IsResultAllowed(type)
    End Function

    ''' <summary>
    ''' Proxy types are always accepted; other types go to AllowType without the visibility rules
    ''' that IsTypeAllowed applies.
    ''' </summary>
    Friend Function IsResultAllowed(ByVal type As Type) As Boolean
        If GetType(_TypeProxy).IsAssignableFrom(type) Then
            Return True
        End If
        Initialize()
        Return AllowType(type)
    End Function

    ''' <summary>
    ''' ByRef types are judged by their element type, and proxy types are always accepted.
    ''' </summary>
    Friend Function IsTypeAllowed(ByVal type As Type) As Boolean
        If type.IsByRef Then type = type.GetElementType
        If GetType(_TypeProxy).IsAssignableFrom(type) Then
            Return True
        End If
        If type.IsSpecialName Then Return False
        ' AndAlso binds tighter than OrElse, so this rejects nested types that are not
        ' nested-public and top-level types that are not public.
        If type.IsNested AndAlso (Not type.IsNestedPublic) OrElse Not type.IsNested AndAlso (Not type.IsPublic) Then Return False
        ' Delegate types declared in System.Threading, such as ThreadStart, are rejected before
        ' the policy is consulted.
        If NetTypeImpl.IsDelegate(type) AndAlso type.Namespace = "System.Threading" Then Return False
        Initialize()
        Return AllowType(type)
    End Function

    ''' <summary>
    ''' Builds the registry key for a type. Without a typemap the key is just the assembly-qualified
    ''' name. With typemap {3, 5} it becomes that name followed by ";3;5;" and the
    ''' assembly-qualified name of the deproxied type.
    ''' </summary>
    Public Shared Function LookupName(ByVal t As Type, ByVal typemap() As Integer) As String
        Dim name As String = t.AssemblyQualifiedName
        If typemap IsNot Nothing Then
            For Each idx As Integer In typemap
                name = name + ";" + CStr(idx)
            Next
            name = name + ";" + NetTypeImpl.Deproxy(t, typemap).AssemblyQualifiedName
        End If
        Return name
    End Function

    ''' <summary>
    ''' Fills realnames_ from the typemap by position, so typemap(i) names proxy slot i;
    ''' &amp;HBB00000 becomes "Object" and any other value is named by the callback.
    ''' </summary>
    Public Sub SetRealnames(ByVal typemap() As Integer)
        If typemap Is Nothing Then Exit Sub
        For i As Integer = 0 To UBound(typemap)
            Dim vt As Integer = typemap(i)
            realnames_(i) = If(vt = &HBB00000, "Object", GetCallbackImpl().GetVTName(vt))
        Next
    End Sub

    ''' <summary>
    ''' Does nothing unless the host supplied a ThrowTerminatedException delegate.
    ''' </summary>
    Friend Sub ThrowTerminatedException(ByVal ex As Exception)
        Initialize()
        If throwterminatedexception_ IsNot Nothing Then throwterminatedexception_.Invoke(ex)
    End Sub

    ''' <summary>
    ''' Case-insensitive because of the dictionary's comparer; an unknown alias gives Nothing.
    ''' </summary>
    Friend Function VBAlias(ByVal name As String) As Type
        Dim t As Type = Nothing
        If vbaliases_.TryGetValue(name, t) Then
            Return t
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a member that can be read with no arguments. Set flags are removed and get and invoke
    ''' flags are added, so a method, field or property with that name can match. The empty type
    ''' array limits methods and indexed properties to parameterless ones. The member's value type
    ''' goes out through ResultType.
    ''' </summary>
    Friend Function NoParamMember(ByVal t As Type, ByVal typemap() As Integer, ByVal bf As BindingFlags, ByVal MemberName As String, ByRef ResultType As Type) As MemberInfo
        ResultType = Nothing
        bf = bf And Not (BindingFlags.SetField Or BindingFlags.SetProperty)
        bf = bf Or BindingFlags.InvokeMethod Or BindingFlags.GetProperty Or BindingFlags.GetField
        Dim m As MemberInfo = FindMember_(t, typemap, bf, MemberName, {}, &H4000, False)
        If m Is Nothing Then Return Nothing
        Select Case m.MemberType
            Case MemberTypes.Field : ResultType = DirectCast(m, FieldInfo).FieldType
            Case MemberTypes.Method : ResultType = DirectCast(m, MethodInfo).ReturnType
            Case MemberTypes.Property : ResultType = DirectCast(m, PropertyInfo).PropertyType
        End Select
        Return m
    End Function

    ''' <summary>
    ''' Uses the same lookup as NoParamMember but returns only the value type, which is Nothing when
    ''' no single member matches or the member is not a field, method or property.
    ''' </summary>
    Friend Function NoParamMemberResultType(ByVal t As Type, ByVal typemap() As Integer, ByVal bf As BindingFlags, ByVal MemberName As String) As Type
        bf = bf And Not (BindingFlags.SetField Or BindingFlags.SetProperty)
        bf = bf Or BindingFlags.InvokeMethod Or BindingFlags.GetProperty Or BindingFlags.GetField
        Dim m As MemberInfo = FindMember_(t, typemap, bf, MemberName, {}, &H4000, False)
        If m Is Nothing Then Return Nothing
        Select Case m.MemberType
            Case MemberTypes.Field : Return DirectCast(m, FieldInfo).FieldType
            Case MemberTypes.Method : Return DirectCast(m, MethodInfo).ReturnType
            Case MemberTypes.Property : Return DirectCast(m, PropertyInfo).PropertyType
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves one member by name. CreateInstance requests look up a constructor by parameter
    ''' types. Otherwise methods, fields and properties are each searched, and an ambiguous match is
    ''' retried with DeclaredOnly. A member is returned only if exactly one of the three searches
    ''' found something.
    ''' </summary>
    Friend Function FindMember_(ByVal t As Type, ByVal typemap() As Integer, ByVal bf As BindingFlags, ByVal MemberName As String, ByVal ts() As Type, ByVal InvokeKind As Short, ByVal extension As Boolean) As MemberInfo
        If (bf And BindingFlags.CreateInstance) <> 0 Then
            Dim ci As ConstructorInfo = t.GetConstructor(ts)
            ' NetTypeImpl.Invokable decides whether the constructor fits InvokeKind; if it does
            ' not, the lookup fails rather than falling back to other members.
            If Not NetTypeImpl.Invokable(ci, InvokeKind, False) Then Return Nothing
            Return ci
        End If
        Dim mi2 As MethodInfo = Nothing
        Dim bdr As New _Binder(Me, t, typemap)
        Dim forcemethod As Boolean = False
        ' Invoke kinds &H5000, &H6000 and &H7000 in the masked bits require a method; 0 and &H4000
        ' allow fields and properties too.
        Select Case (InvokeKind And &H7000)
            Case &H5000 : forcemethod = True
            Case &H6000 : forcemethod = True
            Case &H7000 : forcemethod = True
            Case 0
            Case &H4000
        End Select
        If (bf And BindingFlags.InvokeMethod) <> 0 Then
            If forcemethod Then
                ' The first method in GetMethods order whose name matches ignoring case and which
                ' Invokable accepts wins, with no overload scoring.
                For Each mi As MethodInfo In t.GetMethods(bf)
                    If String.Compare(mi.Name, MemberName, True) <> 0 Then Continue For
                    If Not NetTypeImpl.Invokable(mi, InvokeKind, extension) Then Continue For
                    Return mi
                Next
                Return Nothing 'don't search for property or field if looking for a function
            Else
                Try
                    mi2 = t.GetMethod(MemberName, bf, bdr, ts, Nothing)
                Catch ex1 As AmbiguousMatchException
                    ' An ambiguity usually comes from the same name at several inheritance levels,
                    ' so the retry drops FlattenHierarchy and looks only at members declared on t.
                    Dim bf2 As BindingFlags = bf And Not BindingFlags.FlattenHierarchy
                    bf2 = bf2 Or BindingFlags.DeclaredOnly
                    Try
                        mi2 = t.GetMethod(MemberName, bf2, bdr, ts, Nothing)
                    Catch
                    End Try
                Catch
                End Try
            End If
        End If
        Dim fi2 As FieldInfo = Nothing
        If Not forcemethod AndAlso ((bf And (BindingFlags.GetField Or BindingFlags.SetField)) <> 0) Then
            Try
                fi2 = t.GetField(MemberName, bf)
            Catch ex2 As AmbiguousMatchException
                Dim bf2 As BindingFlags = bf And Not BindingFlags.FlattenHierarchy
                bf2 = bf2 Or BindingFlags.DeclaredOnly
                Try
                    fi2 = t.GetField(MemberName, bf2)
                Catch
                End Try
            Catch
            End Try
        End If
        Dim pi2 As PropertyInfo = Nothing
        If Not forcemethod AndAlso ((bf And (BindingFlags.GetProperty Or BindingFlags.SetProperty)) <> 0) Then
            Try
                pi2 = t.GetProperty(MemberName, bf, bdr, Nothing, ts, Nothing)
            Catch ex3 As AmbiguousMatchException
                Dim bf2 As BindingFlags = bf And Not BindingFlags.FlattenHierarchy
                bf2 = bf2 Or BindingFlags.DeclaredOnly
                Try
                    pi2 = t.GetProperty(MemberName, bf2, bdr, Nothing, ts, Nothing)
                Catch ex4 As AmbiguousMatchException
                    ' When even the declared-only property lookup is ambiguous and no argument
                    ' types were given, the first non-indexed property declared on t with a
                    ' matching name is taken.
                    If pi2 Is Nothing AndAlso ts.Length = 0 Then
                        'We only deal with the case of no optional parameters here -- thankfully, the majority of cases.
                        Dim p3() As PropertyInfo = t.GetProperties(bf)
                        If p3.Length > 0 Then
                            For Each pi3 As PropertyInfo In p3
                                If pi3.DeclaringType IsNot t Then Continue For
                                If pi3.GetIndexParameters.Length <> 0 Then Continue For
                                If String.Compare(MemberName, pi3.Name, True) <> 0 Then Continue For
                                pi2 = pi3
                                Exit For
                            Next
                        End If
                    End If
                Catch
                End Try
            Catch
            End Try
        End If
        ' If, say, both a field and a property match, all three tests fail and Nothing is
        ' returned; special-name results are never returned.
        If mi2 IsNot Nothing AndAlso Not mi2.IsSpecialName AndAlso fi2 Is Nothing AndAlso pi2 Is Nothing Then Return mi2
        If mi2 Is Nothing AndAlso fi2 IsNot Nothing AndAlso Not fi2.IsSpecialName AndAlso pi2 Is Nothing Then Return fi2
        If mi2 Is Nothing AndAlso fi2 Is Nothing AndAlso pi2 IsNot Nothing AndAlso Not pi2.IsSpecialName Then Return pi2
        Return Nothing
    End Function

    ''' <summary>
    ''' appdomain_ must already exist; attaching Nothing turns off the app domain's assembly
    ''' resolving.
    ''' </summary>
    Public Sub AttachCallbackImpl(ByVal callbackimpl As ComCallbackImpl)
        callbackimpl_ = callbackimpl
        appdomain_.EnableAssemblyResolve(callbackimpl_ IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Passing False starts one background thread that runs two collect-and-finalize passes, if
    ''' none is tracked. Passing True pumps pending messages, interrupts that thread if it is still
    ''' running, and forgets it. The return value tells whether a thread is still tracked.
    ''' </summary>
    Public Function Cleanup(ByVal [stop] As Boolean) As Boolean
        If Not [stop] AndAlso cleanupthread_ Is Nothing Then
            cleanupthread_ = New Thread(Sub()
                                            Try
                                                System.GC.Collect()
                                                System.GC.WaitForPendingFinalizers()
                                                System.GC.Collect()
                                                System.GC.WaitForPendingFinalizers()
                                            Catch ex As Exception
                                            End Try
                                        End Sub)
            cleanupthread_.Start()
        ElseIf [stop] AndAlso cleanupthread_ IsNot Nothing Then
            System.Windows.Forms.Application.DoEvents()
            If cleanupthread_.IsAlive Then
                cleanupthread_.Interrupt()
            End If
            cleanupthread_ = Nothing
        End If
        Return cleanupthread_ IsNot Nothing
    End Function

    Public Function CreateBoxImpl() As NetBoxImpl
        Return New NetBoxImpl(Me, Nothing)
    End Function

    Public Function CreateNetContextImpl(ByVal Name As String) As NetContextImpl
        Return New NetContextImpl(Me, Name)
    End Function

    ''' <summary>
    ''' Errors are reported in the return string as "Error=" plus the innermost exception's message,
    ''' so callers must check for that prefix.
    ''' </summary>
    Public Function GetAssemblyName(ByVal Path As String, ByVal AppDir As String) As String
        Try
            Return NetUtil.AdjustedAssemblyName(System.Reflection.Assembly.LoadFrom(Path), AppDir)
        Catch ex As System.Exception
            Do While ex.InnerException IsNot Nothing
                ex = ex.InnerException
            Loop
            Return "Error=" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The name "system.dll" maps to the assembly that holds Regex. Other names have their
    ''' processorArchitecture adjusted to the process's pointer size before loading, so an x86
    ''' request in a 64-bit process loads the AMD64 build. Any load failure returns Nothing.
    ''' </summary>
    Public Function LoadAssembly(ByVal AssemblyName As String) As NetBoxImpl
        Try
            Dim asmbly As Assembly = Nothing
            If AssemblyName = "system.dll" Then
                asmbly = GetType(System.Text.RegularExpressions.Regex).Assembly
            Else
                If IntPtr.Size = 4 Then 'x86 build of netfactoryhost
                    AssemblyName = Replace(AssemblyName, ", processorArchitecture=AMD64", ", processorArchitecture=x86")
                Else    'x64 build of netfactoryhost
                    AssemblyName = Replace(AssemblyName, ", processorArchitecture=X86", ", processorArchitecture=AMD64")
                    AssemblyName = Replace(AssemblyName, ", processorArchitecture=x86", ", processorArchitecture=AMD64")
                End If
                asmbly = System.Reflection.Assembly.Load(AssemblyName)
            End If
            Return New NetBoxImpl(Me, asmbly)
        Catch
            Return Nothing
        End Try
    End Function

    Public Function LoadAssemblyFile(ByVal Path As String) As NetBoxImpl
        Try
            Return New NetBoxImpl(Me, System.Reflection.Assembly.LoadFrom(Path))
        Catch
            Return Nothing
        End Try
    End Function

    Public Function LoadAssemblyCompiledDll(ByVal DllName As INetDllName) As NetBoxImpl
        Return Me.appdomain_.LoadAssemblyCompiledDll(DllName, callbackimpl_)
    End Function

    Public Sub UnloadAssemblyCompiledDll(ByVal DllName As INetDllName)
        Me.appdomain_.UnloadAssemblyCompiledDll(DllName)
    End Sub

    ''' <summary>
    ''' Searches the core library first, then the assembly holding IDynamicMetaObjectProvider. The
    ''' first type registered under an alias keeps it, but each call still returns a new NetTypeImpl
    ''' with the type it found.
    ''' </summary>
    Public Function CreateAliasNetType(ByVal name As String, ByVal vbalias As String, ByVal vt As Integer) As NetTypeImpl
        Dim t As Type = GetType(Object).Assembly.GetType(name)
        If t Is Nothing Then t = GetType(IDynamicMetaObjectProvider).Assembly.GetType(name)
        If t Is Nothing Then Return Nothing
        Dim v As Type = Nothing
        If Not vbaliases_.TryGetValue(vbalias, v) Then
            vbaliases_.Add(vbalias, t)
        End If
        Return New NetTypeImpl(Me, t, vt, vbalias)
    End Function

    Public Function CreateCOMException(ByVal err As Integer, ByVal source As String, ByVal message As String, ByVal helpfile As String, ByVal context As Integer) As NetBoxImpl
        Dim ex As New COMException(message, err)
        ex.Source = source
        ' The help context is appended after "#", so help file "x.chm" with context 12 gives
        ' "x.chm#12".
        ex.HelpLink = helpfile + "#" + CStr(context)
        Return New NetBoxImpl(Me, ex)
    End Function

    Public Function COMInteropPath(ByVal typelib As System.Runtime.InteropServices.ComTypes.ITypeLib, ByVal name As String) As String
        Return AppDomain.COMInteropPath(typelib, name)
    End Function

    ''' <summary>
    ''' Runs at most one queued event per call and returns True when more remain, so callers loop
    ''' until False. The handler runs outside the lock, which lets it queue further events.
    ''' </summary>
    Public Function FirePendingEvent() As Boolean
        Dim rf As Boolean = False
        Dim evt As PendingEvent = Nothing
        SyncLock pendingeventslock_
            If pendingevents_.Count > 0 Then
                evt = pendingevents_.Dequeue
                rf = pendingevents_.Count > 0
            End If
        End SyncLock
        If evt IsNot Nothing Then evt.Invoke()
        Return rf
    End Function

    Public Function GetException(ByVal hresult As Integer, ByVal errinfo As IntPtr) As NetBoxImpl
        ' An HRESULT of zero gives Nothing rather than a boxed exception.
        If hresult = 0 Then Return Nothing
        Return New NetBoxImpl(Me, Marshal.GetExceptionForHR(hresult, errinfo))
    End Function

    Public Function ModuleCast(ByVal punk As IntPtr, ByVal typeimpl As NetTypeImpl) As NetBoxImpl
        Return CreateBoxImpl(ModuleCast_(punk, typeimpl))
    End Function

    ''' <summary>
    ''' Asks the callback for a module proxy of the given VT and wraps it with the type's first
    ''' mapped type. The proxy reference is released whether or not wrapping succeeds, and any error
    ''' results in Nothing.
    ''' </summary>
    Friend Function ModuleCast_(ByVal punk As IntPtr, ByVal typeimpl As NetTypeImpl) As Object
        Dim rf As Object = Nothing
        If typeimpl IsNot Nothing Then
            Dim proxy As IntPtr = IntPtr.Zero
            Try
                proxy = GetCallbackImpl.GetModuleProxy(punk, typeimpl.VT)
                If proxy <> IntPtr.Zero Then
                    rf = ComProxy.CreateProxy(Me, proxy, typeimpl.MapType(0, Nothing), typeimpl.VT)
                End If
            Catch
            End Try
            If proxy <> IntPtr.Zero Then Marshal.Release(proxy)
        End If
        Return rf
    End Function

    ''' <summary>
    ''' Applies only when a COM object is cast to a non-COM type. If no NetTypeImpl is registered
    ''' for the target and unproxied is set, the proxy registry is searched under the same key. The
    ''' IUnknown is released after the cast.
    ''' </summary>
    Friend Function ModuleCast(ByVal value As Object, ByVal type As Type, ByVal typemap() As Integer, ByVal unproxied As Boolean) As Object
        If Not type.IsCOMObject AndAlso value IsNot Nothing AndAlso value.GetType.IsCOMObject Then
            Dim impl As NetTypeImpl = FindNetTypeImpl(type, typemap)
            If impl Is Nothing AndAlso unproxied Then
                impl = GetCallbackImpl.FindProxyNetTypeImpl(LookupName(type, typemap))
            End If
            If impl IsNot Nothing Then
                Dim punk As IntPtr = Marshal.GetIUnknownForObject(value)
                value = ModuleCast_(punk, impl)
                Marshal.Release(punk)
                Return value
            End If
        End If
        Return Nothing
    End Function

    Public Function GetInitData() As Object
        Return initdata_
    End Function

    ''' <summary>
    ''' Passing Nothing for names builds a dynamic array from the unboxed values; otherwise it
    ''' builds a dynamic structure with those names and values.
    ''' </summary>
    Public Function CreateDynamic(ByVal names As String, ByVal boximpls() As NetBoxImpl) As NetBoxImpl
        Dim objs() As Object = NetBoxImpl.Values(boximpls)
        Dim obj As Object = Nothing
        If names Is Nothing Then
            obj = _DynamicArray.Create(Me, objs)
        Else
            obj = _DynamicStructure.Create(Me, names, objs)
        End If
        Return CreateBoxImpl(obj)
    End Function

    ''' <summary>
    ''' Passes no type, so without a host IsDynamicAllowed delegate every token is allowed.
    ''' </summary>
    Public Function IsTokenAllowed(ByVal name As String) As Boolean
        Return IsDynamicAllowed(Nothing, name)
    End Function

    ''' <summary>
    ''' A Nothing or empty input gives Nothing, not an empty array; otherwise each element is
    ''' wrapped by WrapObject in place order.
    ''' </summary>
    Friend Function WrapArray(ByVal Args() As Object) As Object()
        Dim argsw() As Object = Nothing
        If Args IsNot Nothing AndAlso Args.Length > 0 Then
            ReDim argsw(UBound(Args))
            For i As Integer = 0 To UBound(Args)
                argsw(i) = WrapObject(Args(i))
            Next
        End If
        Return argsw
    End Function

    ''' <summary>
    ''' Object arrays, reference types and primitive values are returned unchanged. Other value
    ''' types are flattened into a dynamic structure. For a struct with allowed public fields X and
    ''' Y, the names are "X Y" and the values follow in the same order, fields first, then
    ''' non-indexed instance properties with public getters. If nothing is allowed, the result is
    ''' Nothing.
    ''' </summary>
    Friend Function WrapObject(ByVal value As Object) As Object
        If value Is Nothing Then Return Nothing
        If TypeOf value Is Object() Then Return value

        Dim type As Type = value.GetType
        If Not type.IsValueType OrElse type.IsPrimitive Then Return value

        Dim s As New System.Text.StringBuilder
        Dim v As New List(Of Object)
        Dim fis() As FieldInfo = type.GetFields
        For Each fi As FieldInfo In fis
            If fi.IsStatic OrElse Not fi.IsPublic OrElse fi.IsSpecialName OrElse Not Me.IsMemberAllowed(type, fi) Then Continue For
            If s.Length > 0 Then s.Append(" ")
            s.Append(fi.Name)
            v.Add(fi.GetValue(value))
        Next
        Dim pis() As PropertyInfo = type.GetProperties
        For Each pi As PropertyInfo In pis
            Dim mi As MethodInfo = pi.GetGetMethod
            If mi Is Nothing OrElse mi.IsStatic OrElse Not mi.IsPublic OrElse pi.IsSpecialName OrElse pi.GetIndexParameters.Length <> 0 OrElse Not Me.IsMemberAllowed(type, pi) Then Continue For
            If s.Length > 0 Then s.Append(" ")
            s.Append(pi.Name)
            v.Add(pi.GetValue(value, Nothing))
        Next
        If s.Length > 0 Then
            value = _DynamicStructure.Create(Me, s.ToString, v.ToArray)
        Else
            value = Nothing
        End If
        Return value
    End Function

    ''' <summary>
    ''' Needed after the policy changes, because verdicts in allowedtypes_ are otherwise kept for
    ''' the factory's lifetime.
    ''' </summary>
    Friend Sub ClearCaches()
        allowedtypes_.Clear()
        allowtypebusy_.Clear()
    End Sub

    Private Function AllowBuiltin(ByVal name As String) As Boolean
        If allowbuiltin_ IsNot Nothing Then Return allowbuiltin_.Invoke(name)
        Return True
    End Function

    ''' <summary>
    ''' A host AllowMember delegate decides outright. Without it, members of assemblies lacking the
    ''' scriptable attribute are allowed, and the rest are checked by AllowMemberHelper.
    ''' </summary>
    Private Function AllowMember(ByVal type As Type, ByVal memberInfo As MemberInfo) As Boolean
        If allowmember_ IsNot Nothing Then Return allowmember_.Invoke(type, memberInfo)
        If Not IsScriptable(type.Assembly) Then Return True
        'no recursion on this call
        If allowmemberbusy_ Then Return False
        allowmemberbusy_ = True
        Dim rf As Boolean = AllowMemberHelper(type, memberInfo)
        allowmemberbusy_ = False
        Return rf
    End Function

    ''' <summary>
    ''' Requires the owning type and every type in the member's signature to pass IsTypeAllowed,
    ''' then requires the declaring type to be an enum or scriptable.
    ''' </summary>
    Private Function AllowMemberHelper(ByVal type As Type, ByVal memberInfo As MemberInfo) As Boolean
        If Not IsTypeAllowed(type) Then Return False
        Select Case memberInfo.MemberType
            Case MemberTypes.Constructor
                Dim ci As ConstructorInfo = DirectCast(memberInfo, ConstructorInfo)
                If Not AllowMemberHelper2(ci.GetParameters) Then Return False
            Case MemberTypes.Method
                Dim mi As MethodInfo = DirectCast(memberInfo, MethodInfo)
                If Not IsTypeAllowed(mi.ReturnType) Then Return False
                If Not AllowMemberHelper2(mi.GetParameters) Then Return False
            Case MemberTypes.Field
                Dim fi As FieldInfo = DirectCast(memberInfo, FieldInfo)
                If Not IsTypeAllowed(fi.FieldType) Then Return False
            Case MemberTypes.Property
                Dim pi As PropertyInfo = DirectCast(memberInfo, PropertyInfo)
                If Not IsTypeAllowed(pi.PropertyType) Then Return False
        End Select
        If memberInfo.DeclaringType.IsEnum Then Return True
        If (IsScriptable(memberInfo.DeclaringType)) Then Return True
        'enclosing types of the original are scriptable, but an inherited non-scriptable member from a system type.  
        If type Is memberInfo.DeclaringType Then Return False
        'can inherit from scriptable type from non-scriptable type; 
        'need to check that the parent member isn't also inherited.
        Return AllowMemberHelper(memberInfo.DeclaringType, memberInfo)
    End Function

    ''' <summary>
    ''' Each parameter type must be allowed, and a ByRef Object parameter is always refused.
    ''' </summary>
    Private Function AllowMemberHelper2(ByVal pis() As ParameterInfo) As Boolean
        If pis IsNot Nothing Then
            For Each pi As ParameterInfo In pis
                Dim t As Type = pi.ParameterType
                If Not IsTypeAllowed(t) Then Return False
                If t.IsByRef AndAlso (t.GetElementType Is GetType(Object)) Then Return False
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' A host AllowType delegate decides outright. Arrays are judged by their element type, and
    ''' assemblies without the scriptable attribute are allowed.
    ''' </summary>
    Private Function AllowType(ByVal type As Type) As Boolean
        If allowtype_ IsNot Nothing Then Return allowtype_.Invoke(type)
        If type.IsArray Then type = type.GetElementType
        If Not IsScriptable(type.Assembly) Then Return True
        If allowtypebusy_.ContainsKey(type) Then Return True
        allowtypebusy_.Add(type, True)
        ' The type stays in the busy set only while its own check runs, so a nested check of the
        ' same type, for example through a generic argument, counts as allowed.
        Dim rf As Boolean = AllowTypeHelper(type)
        allowtypebusy_.Remove(type)
        Return rf
    End Function

    Private Function AllowTypeHelper(ByVal type As Type) As Boolean
        Dim rf As Boolean = False
        ' Both allowed and refused verdicts are cached, so each type is evaluated once until
        ' ClearCaches.
        If allowedtypes_.TryGetValue(type, rf) Then Return rf
        rf = AllowTypeHelper2(type)
        allowedtypes_.Add(type, rf)
        Return rf
    End Function

    ''' <summary>
    ''' Open generic parameters are refused. Closed generics need every argument allowed, but only
    ''' when the generic definition itself passes; the type must also carry the scriptable
    ''' attribute.
    ''' </summary>
    Private Function AllowTypeHelper2(ByVal type As Type) As Boolean
        If type.IsGenericParameter Then Return False
        If type.IsGenericType AndAlso Not type.IsGenericTypeDefinition AndAlso IsTypeAllowed(type.GetGenericTypeDefinition) Then
            For Each t As Type In type.GetGenericArguments
                If Not IsTypeAllowed(t) Then Return False
            Next
        End If
        Return IsScriptable(type)
    End Function

    ''' <summary>
    ''' Checks a late-bound name on a type. Without a host delegate, no type or a non-scriptable
    ''' assembly allows it. Otherwise the type must be allowed, the name must resolve to at least
    ''' one public member, and every member with that name must pass IsMemberAllowed.
    ''' </summary>
    Private Function IsDynamicAllowed__(ByVal type As Type, ByVal name As String) As Boolean
        If isdynamicallowed_ IsNot Nothing Then Return isdynamicallowed_.Invoke(type, name)
        If type Is Nothing Then Return True
        If Not IsScriptable(type.Assembly) Then Return True
        If Not IsTypeAllowed(type) Then Return False
        Dim mis() As MemberInfo = type.GetMember(name)
        If mis Is Nothing OrElse mis.Length = 0 Then
            Return False
        End If
        For Each mi As MemberInfo In mis
            If Not IsMemberAllowed(type, mi) Then Return False
        Next
        Return True
    End Function

    'the cache is shared by every factory, so it is locked while it is read and filled
    Public Shared Function IsScriptable(ByVal assemb As Assembly) As Boolean
        Dim rf As Boolean = False
        SyncLock scriptableassembcache_
            ' Refused and accepted results are both stored, so each assembly's attributes are read
            ' only once.
            If scriptableassembcache_.TryGetValue(assemb, rf) Then Return rf
            rf = ScriptableAttributeExists(assemb)
            scriptableassembcache_.Add(assemb, rf)
        End SyncLock
        Return rf
    End Function

    Private Shared Function IsScriptable(ByVal type As Type) As Boolean
        Return ScriptableAttributeExists(type)
    End Function

    Private Shared scriptableguid_ As New Guid("542F6A10-6097-445A-B09E-A248863C2873")
    ''' <summary>
    ''' Scans only attributes declared directly on the provider, not inherited ones.
    ''' Attribute.TypeId normally returns the attribute's Type, so a match needs an attribute whose
    ''' TypeId is a Guid equal to scriptableguid_.
    ''' </summary>
    Public Shared Function ScriptableAttributeExists(ByVal cap As System.Reflection.ICustomAttributeProvider) As Boolean
        Dim attributes() As System.Object = cap.GetCustomAttributes(False)    'Rather than look for a particular attribute class (lots of dependencies), just search for a string
        If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
            For Each a As Object In attributes
                Dim attr As Attribute = TryCast(a, Attribute)
                If attr Is Nothing Then Continue For
                Dim typeid As System.Object = attr.TypeId
                If typeid Is Nothing Then Continue For
                If Not TypeOf typeid Is Guid Then Continue For
                If DirectCast(typeid, Guid) <> scriptableguid_ Then Continue For
                Return True
            Next
        End If
        Return False
    End Function
End Class
End Namespace
