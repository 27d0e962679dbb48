' Wraps one reflected constructor, method, property or field, and calls it with NetBoxImpl
' arguments after NetFactoryImpl has allowed the member. Each constructor runs the access check,
' resolves the member through NetTypeImpl.Deproxy with the supplied type map, and precomputes the
' result-type data that ResultNetType reports. InvokeMember unpacks the boxed arguments and passes
' them to InvokeMember_. That method may first read a parameterless member set through
' MemberInfo1, then packs param arrays, fills optional parameters and builds a by-ref mask before
' invoking. InvokeMember then copies by-ref values back and boxes either the result or the caught
' exception.
Imports System.Reflection

Namespace FendaLin.Basic

<System.Runtime.InteropServices.Guid("B2DBC6B1-57CF-1110-8D99-2FA7D4D70EAB")>
Public Class NetMemberImpl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Shared factory used for access checks, result checks, type lookup, boxing and by-ref
    ''' copy-back.
    ''' </summary>
    Private factoryimpl_ As NetFactoryImpl
    ''' <summary>
    ''' Type map handed to Deproxy and to _Binder; ResultNetType also indexes it through
    ''' resulttypemap_.
    ''' </summary>
    Private typemap_() As Integer
    ''' <summary>
    ''' Optional member read on the target before memberinfo2_ runs; its value becomes the new
    ''' target. It stays Nothing unless MemberInfo1 is assigned.
    ''' </summary>
    Private memberinfo1_ As MemberInfo
    Private memberinfo2_ As MemberInfo
    ''' <summary>
    ''' When True, the target box is passed as the first argument, so parameter 0 is skipped in
    ''' by-ref bits and parameter indexes.
    ''' </summary>
    Private extension_ As Boolean
    Private resulttype_ As Type
    ''' <summary>
    ''' Set only when deproxying the result type changes it; otherwise it stays Nothing.
    ''' </summary>
    Private resulttypemap_() As Integer
    ''' <summary>
    ''' Only assigned for properties; ResultNetType consults it only when memberinfo2_ is a
    ''' property.
    ''' </summary>
    Private settingallowed_ As Boolean
    ''' <summary>
    ''' Array rank of the member's result type, or 0 when the result is not an array.
    ''' </summary>
    Private rank_ As Short
    Private nullableresult_ As Boolean


    Friend WriteOnly Property MemberInfo1() As MemberInfo
        Set(ByVal value As MemberInfo)
            ' Resolved through the same type map as memberinfo2_ so that both members refer to
            ' deproxied reflection objects.
            memberinfo1_ = NetTypeImpl.Deproxy(value, typemap_)
        End Set
    End Property

    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type2 As Type, ByVal typemap() As Integer, ByVal memberinfo2 As MemberInfo, ByVal [extension] As Boolean)

        factoryimpl_ = factoryimpl

        memberinfo2_ = memberinfo2

        typemap_ = typemap

        extension_ = [extension]

        Dim t As Type = Nothing

        ' The access check sees the member as passed in, before Deproxy replaces it.
        If Not factoryimpl_.IsMemberAllowed(type2, memberinfo2) Then
            Throw If(memberinfo2.MemberType = MemberTypes.Constructor, New Exception("New not allowed."), New Exception("Call not allowed."))
        End If

        ' The result type is read from the unresolved member so that InitResultType can detect
        ' proxy types. A constructor yields its declaring type because invoking it produces an
        ' instance.
        Select Case memberinfo2_.MemberType
            Case MemberTypes.Constructor
                t = DirectCast(memberinfo2_, ConstructorInfo).DeclaringType
            Case MemberTypes.Method
                t = DirectCast(memberinfo2_, MethodInfo).ReturnType
            Case MemberTypes.Field
                t = DirectCast(memberinfo2_, FieldInfo).FieldType
            Case MemberTypes.Property
                t = DirectCast(memberinfo2_, PropertyInfo).PropertyType
        End Select

        ' This must come before InitResultType, which reads memberinfo2_'s member type and setter.
        memberinfo2_ = NetTypeImpl.Deproxy(memberinfo2, typemap_)

        ' Void methods leave resulttype_ Nothing, and ResultNetType then returns Nothing.
        If t IsNot GetType(Void) Then
            InitResultType(t)
        End If

    End Sub

    ''' <summary>
    ''' Property-only variant: extension_ stays False and the result type comes directly from the
    ''' property.
    ''' </summary>
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As Type, ByVal typemap() As Integer, ByVal pi As PropertyInfo)

        factoryimpl_ = factoryimpl

        typemap_ = typemap

        If Not factoryimpl_.IsMemberAllowed(type, pi) Then
            Throw New Exception("Call not allowed.")
        End If

        memberinfo2_ = NetTypeImpl.Deproxy(pi, typemap_)

        InitResultType(pi.PropertyType)

    End Sub

    ''' <summary>
    ''' Field-only variant: settingallowed_ stays False, which ResultNetType ignores for fields.
    ''' </summary>
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As Type, ByVal typemap() As Integer, ByVal fi As FieldInfo)

        factoryimpl_ = factoryimpl

        typemap_ = typemap

        If Not factoryimpl_.IsMemberAllowed(type, fi) Then
            Throw New Exception("Call not allowed.")
        End If

        memberinfo2_ = NetTypeImpl.Deproxy(fi, typemap_)

        InitResultType(fi.FieldType)

    End Sub

    Private Sub InitResultType(ByVal t As Type)

        resulttype_ = t

        ' When Deproxy maps the type to a different one, the type map is kept so that
        ' ResultNetType can resolve proxy types later.
        If NetTypeImpl.Deproxy(resulttype_, typemap_) IsNot resulttype_ Then
            resulttypemap_ = typemap_
        End If

        ' Arrays report their element type plus a rank; for example Integer(,) gives resulttype_
        ' Integer and rank_ 2.
        If t.IsArray Then
            resulttype_ = t.GetElementType()
            rank_ = CType(t.GetArrayRank(), Short)
            nullableresult_ = True
        ElseIf t Is GetType(String) Then
            nullableresult_ = True
        Else
            ' Other types count as nullable only when NetTypeImpl reports an underlying nullable
            ' type for them.
            nullableresult_ = NetTypeImpl.GetNullableUnderlyingType(resulttype_) IsNot Nothing
        End If

        If memberinfo2_.MemberType = MemberTypes.Property Then
            Dim pi As PropertyInfo = DirectCast(memberinfo2_, PropertyInfo)
            ' GetSetMethod() without arguments returns only a public setter, so a property with a
            ' non-public setter is treated as read-only.
            settingallowed_ = pi.GetSetMethod() IsNot Nothing
        End If

    End Sub

    ''' <summary>
    ''' The preliminary member's name takes precedence, because that member is evaluated first.
    ''' </summary>
    Public Function Name() As String

        If (memberinfo1_ Is Nothing) Then
            Return memberinfo2_.Name
        End If
        Return memberinfo1_.Name

    End Function

    ''' <summary>
    ''' Dim_ receives the array rank, which is 0 for non-arrays. Asking about a set on a read-only
    ''' property throws here, before invocation.
    ''' </summary>
    Public Function ResultNetType(ByVal IsSet As Boolean, ByRef Dim_ As Short, ByRef VT As Integer) As NetTypeImpl

        If (IsSet) AndAlso (Not settingallowed_) AndAlso (memberinfo2_.MemberType = MemberTypes.Property) Then
            Throw New Exception("Property is read only.")
        End If

        Dim_ = rank_

        Dim result As NetTypeImpl

        ' A result type derived from _TypeProxy is not resolved to a NetTypeImpl. Instead, the
        ' number parsed from its name starting at the eleventh character indexes the type map, and
        ' that entry is returned through VT.
        If (resulttypemap_ IsNot Nothing) AndAlso (resulttype_ IsNot Nothing) AndAlso (resulttype_.BaseType Is GetType(_TypeProxy)) Then

            Dim index As Integer = CInt(Mid(resulttype_.Name, 11))

            VT = resulttypemap_(index)

            result = Nothing

        Else

            ' In this branch VT is left untouched.
            result = If(resulttype_ IsNot Nothing, factoryimpl_.FindOrCreateNetTypeImpl(resulttype_, resulttypemap_), Nothing)

        End If

        Return result

    End Function

    Public Function InvokeMember(ByVal boximpl As NetBoxImpl, ByVal invokekind As Short, ByRef Args() As NetBoxImpl, ByRef ByRefs As Integer, ByRef NullableResult As Boolean, ByRef Ex As NetBoxImpl) As NetBoxImpl

        ' For extension members the target's value is placed ahead of the arguments.
        Dim values As Object() = If(extension_, NetBoxImpl.Values(boximpl, Args), NetBoxImpl.Values(Args))

        Dim result As Object = Nothing

        Try

            ' FixIndexedArray runs only when the invocation did not throw.
            result = InvokeMember_(boximpl, invokekind, values, ByRefs, NullableResult)

            If boximpl IsNot Nothing Then
                boximpl.FixIndexedArray()
            End If

            ' Copy-back runs only when InvokeMember_ reported at least one by-ref parameter.
            If ByRefs <> 0 Then
                factoryimpl_.CopyBack(Args, values, ByRefs, extension_)
            End If

        Catch ex_ As Exception
            ' Exceptions are returned through Ex instead of being thrown; if InvokeMember_ threw,
            ' the returned box wraps Nothing.
            Ex = factoryimpl_.CreateBoxImpl(ex_)
        End Try

        Return factoryimpl_.CreateBoxImpl(result)

    End Function

    Public Function InvokeMember_(ByVal boximpl As NetBoxImpl, ByVal invokekind As Short, ByRef Values() As Object, ByRef ByRefs As Integer, ByRef NullableResult As Boolean) As Object

        ' These outputs are reset first so that a failed call leaves ByRefs at 0 and
        ' NullableResult False.
        ByRefs = 0

        NullableResult = False

        Dim result As Object = Nothing

        Dim setting As Boolean = False

        ' The low four bits select the kind of access; the value 2 marks a set.
        If (invokekind And 15) = 2 Then
            setting = True
        End If

        Dim obj As Object = Nothing

        ' A non-extension call needs a non-null target unless bit 32 is set in invokekind.
        If (Not extension_) AndAlso ((invokekind And 32) = 0) Then

            If boximpl IsNot Nothing Then
                obj = boximpl.GetValueRaw()
            End If

            If obj Is Nothing Then
                Throw New NullReferenceException()
            End If

        End If

        Try

            ' The preliminary member is read with no arguments, and its value becomes the target
            ' for memberinfo2_.
            If memberinfo1_ IsNot Nothing Then

                obj = NetTypeImpl.TryComCast(obj, memberinfo1_.DeclaringType)

                Dim boxed As ValueType = TryCast(obj, ValueType)

                Select Case memberinfo1_.MemberType

                    Case MemberTypes.Method
                        Dim mi As MethodInfo = DirectCast(memberinfo1_, MethodInfo)
                        If boxed Is Nothing Then
                            obj = mi.Invoke(obj, Nothing)
                        Else
                            obj = mi.Invoke(boxed, Nothing)
                        End If
                    Case MemberTypes.Property
                        Dim mi As MethodInfo = DirectCast(memberinfo1_, PropertyInfo).GetGetMethod()
                        If boxed Is Nothing Then
                            obj = mi.Invoke(obj, Nothing)
                        Else
                            obj = mi.Invoke(boxed, Nothing)
                        End If
                    Case MemberTypes.Field
                        Dim fi As FieldInfo = DirectCast(memberinfo1_, FieldInfo)
                        If boxed Is Nothing Then
                            obj = fi.GetValue(obj)
                        Else
                            obj = fi.GetValue(boxed)
                        End If
                End Select

                ' The intermediate value must pass the factory's result check before it is used as
                ' a target.
                If Not factoryimpl_.IsResultAllowed(obj) Then
                    Throw New Exception(String.Format("Type {0} is not allowed.", obj.GetType().FullName))
                End If

            End If

            Dim binder As Binder = New _Binder(factoryimpl_, memberinfo2_.DeclaringType, typemap_)

            Select Case memberinfo2_.MemberType

                Case MemberTypes.Constructor, MemberTypes.Method, MemberTypes.Property

                    Dim ci As ConstructorInfo = Nothing
                    Dim mi As MethodInfo = Nothing
                    Dim pis As ParameterInfo() = Nothing

                    Select Case memberinfo2_.MemberType
                        Case MemberTypes.Constructor
                            ci = DirectCast(memberinfo2_, ConstructorInfo)
                            pis = ci.GetParameters()
                        Case MemberTypes.Method
                            mi = DirectCast(memberinfo2_, MethodInfo)
                            pis = mi.GetParameters()
                        Case MemberTypes.Property
                            Dim pi As PropertyInfo = DirectCast(memberinfo2_, PropertyInfo)
                            ' The accessor depends on the direction: the setter when setting,
                            ' otherwise the getter.
                            mi = If(setting, pi.GetSetMethod(), pi.GetGetMethod())
                            If mi Is Nothing Then
                                Throw New Exception(If(setting, "Property is read only.", "Property is write only."))
                            End If
                            pis = mi.GetParameters()
                    End Select

                    ' done becomes False only when arguments are packed into a param array. In
                    ' that case optional filling, restoring the argument length and the ByRefs
                    ' mask are all skipped.
                    Dim done As Boolean = True

                    Dim n As Integer = If(Values Is Nothing, 0, Values.Length)

                    If NetTypeImpl.IsParamArray(memberinfo2_) Then

                        ' Values pass through unchanged only when their count matches the
                        ' parameters and the last one is already an array. That array must also
                        ' fit the parameter, either because the parameter is Object() or because
                        ' the types match exactly.
                        If (n <> pis.Length) OrElse (Values(UBound(Values)) Is Nothing) OrElse (Not Values(UBound(Values)).GetType().IsArray()) OrElse
                                                                                      ((pis(UBound(pis)).ParameterType IsNot GetType(Object())) AndAlso (Values(UBound(Values)).GetType() IsNot pis(UBound(pis)).ParameterType)) Then

                            done = False

                            Dim t As Type = pis(UBound(pis)).ParameterType.GetElementType()

                            ' Trailing values are packed from index UBound(pis) onward. For
                            ' example, with parameters (a, ParamArray rest()) and 4 values, the
                            ' array has 3 elements taken from Values(1..3), and Values shrinks to
                            ' 2 elements.
                            Dim [paramarray] As Array = Array.CreateInstance(t, n - UBound(pis))

                            For i As Integer = 0 To UBound([paramarray])
                                Dim value As Object = Values(UBound(pis) + i)
                                If (t IsNot GetType(Object)) AndAlso (value IsNot Nothing) AndAlso (value.GetType() IsNot t) Then
                                    value = binder.ChangeType(value, t, Nothing)
                                End If
                                [paramarray].SetValue(value, i)
                            Next

                            If Values Is Nothing Then
                                ReDim Values(UBound(pis))
                            Else
                                ReDim Preserve Values(UBound(pis))
                            End If

                            Values(UBound(pis)) = [paramarray]
                        End If

                    End If

                    If done Then

                        ' The argument list is padded or trimmed to the parameter count; new slots
                        ' start as Nothing.
                        If n <> pis.Length Then
                            If Values Is Nothing Then
                                ReDim Values(UBound(pis))
                            Else
                                ReDim Preserve Values(UBound(pis))
                            End If
                        End If

                        ' For a setter, the assigned value arrives last and moves to the setter's
                        ' final parameter. For example, with parameters (i, j optional, value) and
                        ' values (i, v), v moves to slot 2 and slot 1 gets j's default value.
                        If (setting) AndAlso (n - 1 < UBound(pis)) Then
                            Values(UBound(pis)) = Values(n - 1)
                            Values(n - 1) = Nothing
                            For i As Integer = n - 1 To UBound(pis) - 1
                                If pis(i).IsOptional Then Values(i) = pis(i).DefaultValue
                            Next
                        Else
                            ' Missing trailing optional parameters get their default values;
                            ' missing required ones stay Nothing.
                            For i As Integer = n To UBound(pis)
                                If pis(i).IsOptional Then Values(i) = pis(i).DefaultValue
                            Next
                        End If

                    End If

                    obj = NetTypeImpl.TryComCast(obj, memberinfo2_.DeclaringType)

                    If ci IsNot Nothing Then
                        result = ci.Invoke(BindingFlags.Default, binder, Values, Nothing)
                    Else
                        Dim boxed As ValueType = TryCast(obj, ValueType)
                        If boxed Is Nothing Then
                            result = mi.Invoke(obj, BindingFlags.Default, binder, Values, Nothing)
                        Else
                            result = mi.Invoke(boxed, BindingFlags.Default, binder, Values, Nothing)
                            ' Writes the boxed value type back into the box, so changes the method
                            ' made to the struct are kept.
                            boximpl.SetValue(obj)
                        End If
                        ' The factory's result check applies only to methods declared to return
                        ' Object.
                        If (mi.ReturnType Is GetType(Object)) AndAlso (Not factoryimpl_.IsResultAllowed(result)) Then
                            Throw New Exception(String.Format("Type {0} is not allowed.", result.GetType().FullName))
                        End If
                    End If

                    ' The argument list is shrunk back to the caller's original length so that
                    ' CopyBack lines up with the passed arguments.
                    If (done) AndAlso (n <> pis.Length) Then
                        If n = 0 Then
                            Values = Nothing
                        Else
                            ReDim Preserve Values(n - 1)
                        End If
                    End If

                    If (done) Then
                        Dim count As Integer = pis.Length
                        If (extension_) Then count -= 1
                        ' Only 31 bits fit in the mask. With more parameters, the sign bit is set
                        ' as a marker and the extra parameters are not recorded.
                        If (count > 31) Then
                            count = 31
                            ByRefs = Integer.MinValue
                        End If
                        Dim index As Integer = If(extension_, 1, 0)
                        For i As Integer = 0 To count - 1
                            If (pis(index).ParameterType.IsByRef) Then
                                ' Bit i is set when the i-th visible parameter is ByRef; for
                                ' example, (ByVal a, ByRef b) gives ByRefs = 2.
                                ByRefs = ByRefs Or (1 << i)
                            End If
                            index += 1
                        Next
                    End If

                Case MemberTypes.Field

                    Dim fi As FieldInfo = DirectCast(memberinfo2_, FieldInfo)

                    If (setting) Then

                        Dim boxed As ValueType = TryCast(obj, ValueType)

                        If (boxed Is Nothing) Then

                            ' Only Values(0) is used as the new field value.
                            fi.SetValue(obj, Values(0), BindingFlags.Default, binder, Nothing)
                        Else
                            fi.SetValue(boxed, Values(0), BindingFlags.Default, binder, Nothing)
                            boximpl.SetValue(obj)
                        End If

                    Else

                        result = fi.GetValue(obj)

                    End If

            End Select

        Catch ex As TargetInvocationException
            ' Reflection wraps errors raised by the called member, so the inner exception is
            ' rethrown to surface the real error.
            If ex.InnerException IsNot Nothing Then
                Throw ex.InnerException
            End If
            Throw
        End Try

        ' Reached only on success; after an exception NullableResult stays False.
        NullableResult = nullableresult_

        Return result

    End Function

    Public Function IsMethod() As Boolean

        Return memberinfo2_.MemberType = MemberTypes.Method

    End Function

    ''' <summary>
    ''' Resolves a parameter's type through the factory, using the same type map as invocation.
    ''' </summary>
    Public Function ParameterNetType(ByVal Index As Short) As NetTypeImpl

        Dim t As Type = GetParameterType(Index)

        Return factoryimpl_.FindOrCreateNetTypeImpl(t, typemap_)

    End Function

    Private Function GetParameterType(ByVal Index As Short) As Type

        ' For extension members the hidden first parameter is skipped.
        If (extension_) Then Index += CShort(1)

        Dim pis As ParameterInfo() = Nothing

        Select Case memberinfo2_.MemberType
            Case MemberTypes.Constructor
                Dim ci As ConstructorInfo = DirectCast(memberinfo2_, ConstructorInfo)
                pis = ci.GetParameters()
            Case MemberTypes.Method
                Dim mi As MethodInfo = DirectCast(memberinfo2_, MethodInfo)
                pis = mi.GetParameters()
            Case MemberTypes.Property
                Dim pi As PropertyInfo = DirectCast(memberinfo2_, PropertyInfo)
                ' A property's setter is preferred, so its parameters include the trailing value
                ' parameter.
                Dim mi As MethodInfo = pi.GetSetMethod()
                If mi Is Nothing Then
                    mi = pi.GetGetMethod()
                End If
                If mi IsNot Nothing Then
                    pis = mi.GetParameters()
                End If
            Case Else
                Return Nothing
        End Select

        If pis IsNot Nothing Then
            ' A member whose only parameter is the extension target yields Nothing.
            If pis.Length > (If(extension_, 1, 0)) Then
                If Index < pis.Length Then
                    Return pis(Index).ParameterType
                End If
                ' An index past the end maps to the last parameter for param-array members, which
                ' returns the array type rather than its element type.
                If NetTypeImpl.IsParamArray(memberinfo2_) Then
                    Return pis(pis.Length - 1).ParameterType
                End If
            End If
        End If

        Return Nothing

    End Function

End Class

End Namespace
