' Script structures and reflection binding that can convert loosely typed script values.
' _DynamicStructure keeps named values in a case-insensitive dictionary, reached either by member
' access or by a single string index. _Binder passes every request to Type.DefaultBinder first and
' steps in only when that fails or finds nothing. It then coerces arguments or parameter types
' against the first candidate, swaps the _Delegate placeholder for real delegate parameter types,
' drops generic candidates on ambiguity, and falls back to the factory's ModuleCast with the
' shared typemap.
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.Dynamic
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace FendaLin.Basic

''' <summary>
''' Every Try* override returns True, so reading an unknown name gives Nothing instead of a binding
''' error. Names differing only in case share one entry.
''' </summary>
Friend Class _DynamicStructure
    Inherits DynamicObject

    Private factory_ As NetFactory
    Private dict_ As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Values go through the factory's WrapArray before being stored; the positional constructor
    ''' stores them as given.
    ''' </summary>
    Public Shared Function Create(ByVal factory As NetFactory, ByVal names As String, ByVal Args() As Object) As Object
        Dim args2() As Object = factory.WrapArray(Args)
        Return New _DynamicStructure(factory, names, args2)
    End Function

    ''' <summary>
    ''' The names are split on single spaces, and name i takes Values(i), so Values needs at least
    ''' as many entries as there are names. For example, "x y" with {1, 2} gives x=1 and y=2. A
    ''' repeated name, in any case, keeps the later value.
    ''' </summary>
    Public Sub New(ByVal factory As NetFactory, ByVal names As String, ByVal Values() As Object)
        factory_ = factory
        Dim nms() As String = names.Split(" "c)
        For i As Integer = 0 To UBound(nms)
            dict_(nms(i)) = Values(i)
        Next
    End Sub

    Public Sub New(ByVal factory As NetFactory, ByVal dict As IDictionary(Of String, Object))
        factory_ = factory
        Dim d As KeyValuePair(Of String, Object)
        For Each d In dict
            ' Unlike the positional constructor, each value here is passed through the factory's
            ' WrapObject.
            dict_(d.Key) = factory.WrapObject(d.Value)
        Next
    End Sub

    Public Overloads Overrides Function GetDynamicMemberNames() As IEnumerable(Of String)
        Return dict_.Keys()
    End Function

    ''' <summary>
    ''' Only a single index names an entry; CType turns a non-string index such as 3 into "3".
    ''' Several indexes give Nothing, which GetValue reads as Nothing and SetValue ignores.
    ''' </summary>
    Private Function GetName(ByVal indexes() As Object) As String
        If indexes.Length = 1 Then
            Return CType(indexes(0), String)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetValue(ByVal name As String) As Object
        Dim value As Object = Nothing
        ' A Nothing or empty name, or a missing key, leaves value as Nothing, because TryGetValue
        ' resets it when the key is not found.
        If Not String.IsNullOrEmpty(name) Then
            dict_.TryGetValue(name, value)
        End If
        Return value
    End Function

    Private Sub SetValue(ByVal name As String, ByVal value As Object)
        ' Writes under a Nothing or empty name are dropped without error.
        If Not String.IsNullOrEmpty(name) Then
            dict_(name) = value
        End If
    End Sub

    Public Overrides Function TryGetIndex(binder As GetIndexBinder, indexes() As Object, ByRef result As Object) As Boolean
        result = GetValue(GetName(indexes))
        Return True
    End Function

    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
        result = GetValue(binder.Name)
        Return True
    End Function

    Public Overrides Function TrySetIndex(binder As SetIndexBinder, indexes() As Object, value As Object) As Boolean
        SetValue(GetName(indexes), value)
        Return True
    End Function

    Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
        SetValue(binder.Name, value)
        Return True
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        sb.Append("{")
        For Each key As String In dict_.Keys
            ' Length above 1 means an entry already follows the brace, giving output such as {x=1,
            ' y=null}.
            If sb.Length > 1 Then sb.Append(", ")
            sb.Append(key)
            sb.Append("=")
            Dim value = dict_(key)
            sb.Append(If(value Is Nothing, "null", value.ToString))
        Next
        sb.Append("}")
        Return sb.ToString
    End Function

End Class

Friend Class _Binder
    Inherits Binder

    ''' <summary>
    ''' Every override begins with this shared default binder.
    ''' </summary>
    Private Shared binder_ As Binder = Type.DefaultBinder
    Private type_ As Type
    ''' <summary>
    ''' Never read here except when it is handed unchanged to ModuleCast.
    ''' </summary>
    Private typemap_ As Integer()
    Private factory_ As NetFactory

    Public Sub New(ByVal factory As NetFactory, ByVal type As Type, ByVal typemap() As Integer)
        factory_ = factory
        type_ = type
        typemap_ = typemap
    End Sub

    Public Overrides Function BindToField(bindingAttr As BindingFlags, match() As FieldInfo, value As Object, culture As CultureInfo) As FieldInfo
        Try
            Return binder_.BindToField(bindingAttr, match, value, culture)
        Catch ex As MissingFieldException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' On MissingMethodException the arguments are coerced in place against the first candidate's
    ''' parameters, and binding is retried once. On AmbiguousMatchException the call recurses with
    ''' only the non-generic candidates. This ends because that filter returns Nothing when it can
    ''' narrow nothing further.
    ''' </summary>
    Public Overrides Function BindToMethod(bindingAttr As BindingFlags, ByVal match() As MethodBase, ByRef args() As Object, modifiers() As System.Reflection.ParameterModifier, culture As System.Globalization.CultureInfo, names() As String, ByRef state As Object) As System.Reflection.MethodBase
        Try
            Return binder_.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)
        Catch ex As MissingMethodException
            If CoerceArgs(match(0).GetParameters, args, culture) Then
                Return binder_.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)
            Else
                Throw
            End If
        Catch ex As AmbiguousMatchException
            Dim match2 As MethodBase() = RemoveMethodsWithGenericParameters(match)
            If match2 IsNot Nothing Then
                Return BindToMethod(bindingAttr, match2, args, modifiers, culture, names, state)
            Else
                Throw
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The checks run in order: unwrap Nullable, then numeric, Char, and a conversion method from
    ''' NetType. Anything still unhandled goes to the default binder, and if any step throws,
    ''' ModuleCast is tried.
    ''' </summary>
    Public Overrides Function ChangeType(ByVal value As Object, ByVal type As Type, ByVal culture As CultureInfo) As Object
        Try
            If value IsNot Nothing Then
                Dim t1 As System.Type = value.GetType
                ' Only for a value-type source is a Nullable target unwrapped; an Integer going to
                ' Nullable(Of Long) is converted to Long.
                If t1.IsValueType Then
                    Dim t2 As Type = Nullable.GetUnderlyingType(type)
                    If t2 IsNot Nothing Then
                        type = t2
                    End If
                End If
                If NetBox.IsNumeric(type) Then
                    ' Boolean to numeric follows the VB convention: True becomes -1, so a Double
                    ' target receives -1.0.
                    If Type.GetTypeCode(t1) = TypeCode.Boolean Then
                        Return Convert.ChangeType(If(CBool(value), -1, 0), type)
                    ElseIf NetBox.IsNumeric(t1) Then
                        Return Convert.ChangeType(value, type)
                    End If
                ElseIf Type.GetTypeCode(type) = TypeCode.Char Then
                    ' Only a one-character string becomes a Char; longer strings fall through to
                    ' the default binder.
                    If Type.GetTypeCode(t1) = TypeCode.String AndAlso CStr(value).Length = 1 Then
                        Return CChar(value)
                    End If
                Else
                    Dim mi As MethodInfo = NetType.GetConversionFromMethod(type, t1)
                    If mi IsNot Nothing Then
                        ' The method that NetType.GetConversionFromMethod returns is invoked with
                        ' no instance and the value as its only argument.
                        Return mi.Invoke(Nothing, {value})
                    End If
                End If
            End If
            Return binder_.ChangeType(value, type, culture)
        Catch ex As Exception
            ' A non-Nothing ModuleCast result replaces the failed conversion. Otherwise a
            ' NotSupportedException is rethrown with the source and target type names appended,
            ' and any other exception is rethrown unchanged.
            Dim newvalue = factory_.ModuleCast(value, type, typemap_, True)
            If newvalue IsNot Nothing Then
                Return newvalue
            ElseIf TypeOf ex Is NotSupportedException Then
                Throw New NotSupportedException($"{ex.Message} Can't convert {If(value?.GetType?.FullName, "Nothing")} to {type.FullName}.")
            Else
                Throw
            End If
        End Try
    End Function

    Public Overrides Sub ReorderArgumentArray(ByRef args() As Object, ByVal state As Object)
        binder_.ReorderArgumentArray(args, state)
    End Sub

    Public Overrides Function SelectMethod(bindingAttr As BindingFlags, match() As MethodBase, types() As Type, modifiers() As System.Reflection.ParameterModifier) As System.Reflection.MethodBase
        Dim mb As MethodBase = Nothing
        Try
            mb = binder_.SelectMethod(bindingAttr, match, types, modifiers)
        Catch ex As AmbiguousMatchException
            Dim match2 As MethodBase() = RemoveMethodsWithGenericParameters(match)
            If match2 IsNot Nothing Then
                Return SelectMethod(bindingAttr, match2, types, modifiers)
            Else
                Throw
            End If
        End Try
        ' When the default binder finds nothing, each candidate is tried alone with _Delegate
        ' argument types replaced by that candidate's delegate parameter types.
        If mb Is Nothing Then
            For i As Integer = 0 To UBound(match)
                ' A candidate with fewer parameters than types is passed over.
                If match(i).GetParameters.Length < types.Length Then Continue For
                Dim coerced() As Type = Nothing
                ReDim coerced(UBound(types))
                Dim newtypes As Boolean = False
                For j As Integer = 0 To UBound(types)
                    Dim mtype As Type = match(i).GetParameters(j).ParameterType
                    If types(j) Is GetType(_Delegate) AndAlso NetType.IsDelegate(mtype) Then
                        newtypes = True
                        coerced(j) = mtype
                    Else
                        coerced(j) = types(j)
                    End If
                Next
                If newtypes Then
                    mb = binder_.SelectMethod(bindingAttr, {match(i)}, coerced, modifiers)
                    If mb IsNot Nothing Then
                        Return mb
                    End If
                End If
            Next
            ' As a last resort the types are coerced against the first candidate only. CoerceTypes
            ' overwrites them with that candidate's parameter types, so the default binder can
            ' then match it exactly.
            If Not CoerceTypes(match(0).GetParameters, types) Then
                Return Nothing
            Else
                Return binder_.SelectMethod(bindingAttr, match, types, modifiers)
            End If
        Else
            Return mb
        End If
    End Function

    Public Overrides Function SelectProperty(bindingAttr As BindingFlags, match() As PropertyInfo, returnType As Type, indexes() As Type, modifiers() As System.Reflection.ParameterModifier) As System.Reflection.PropertyInfo
        Dim mp As PropertyInfo = Nothing
        Try
            ' Ambiguity is rethrown here; only a failure to find a match gets the retry below.
            mp = binder_.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
        Catch ex As AmbiguousMatchException
            Throw
        End Try
        If mp Is Nothing Then
            ' The index types are coerced against the first property's index parameters, following
            ' the same last-resort rule as SelectMethod.
            If Not CoerceTypes(match(0).GetIndexParameters, indexes) Then
                Return Nothing
            Else
                Return binder_.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
            End If
        Else
            Return mp
        End If
    End Function

    Private Function CoerceArgs(ByVal params As ParameterInfo(), ByVal args() As Object, ByVal culture As CultureInfo) As Boolean
        ' Only the arguments given are typed and coerced; Nothing counts as Object.
        Dim ptypes(Math.Min(params.Length, args.Length) - 1) As Type
        For i As Integer = 0 To UBound(ptypes)
            ptypes(i) = If(args(i) Is Nothing, GetType(Object), args(i).GetType)
        Next
        ' args is rewritten only after the types pass. An incompatible type makes CoerceTypes
        ' throw InvalidCastException rather than return False.
        If Not CoerceTypes(params, ptypes) Then
            Return False
        End If
        Dim p As Integer = 0
        For Each m As ParameterInfo In params
            ' Stops at the shorter of params and args, so extra arguments are left as they are.
            If p > UBound(args) Then Exit For
            args(p) = CoerceArg(args(p), m.ParameterType, culture)
            p += 1
        Next
        Return True
    End Function

    Private Function CoerceArg(ByVal value As Object, ByVal targettype As Type, ByVal culture As CultureInfo) As Object
        Dim sourcetype As Type = GetType(Object)
        If value IsNot Nothing Then
            sourcetype = value.GetType
        End If
        If targettype.IsEnum Then
            ' Enum.ToObject builds the enum value from the incoming value, such as its underlying
            ' number.
            value = System.Enum.ToObject(targettype, value)
        ElseIf targettype.IsValueType Then
            If NetType.IsNullableType(targettype) Then
                targettype = Nullable.GetUnderlyingType(targettype)
            End If
            ' A Nullable target is converted to its underlying type. Converting True yields 1,
            ' which is then replaced by -1 to match the Boolean rule in ChangeType.
            value = System.Convert.ChangeType(value, targettype, culture)
            If NetBox.IsNumeric(targettype) AndAlso sourcetype Is GetType(Boolean) AndAlso value = 1 Then
                value = -1
            End If
        ElseIf NetType.IsDelegate(targettype) Then
            ' The value's IUnknown is passed to CreateNetDelegate, and this method's own reference
            ' is released right after. Only when the result holds a _DelegateWrapper is its
            ' compiled delegate used; otherwise the value passes through unchanged.
            Dim iunknown As IntPtr = Marshal.GetIUnknownForObject(value)
            Dim nd As NetBox = factory_.CreateNetDelegate(iunknown, targettype)
            Marshal.Release(iunknown)
            If nd IsNot Nothing Then
                Dim dw As _DelegateWrapper = TryCast(nd.GetValueRaw, _DelegateWrapper)
                If dw IsNot Nothing Then
                    value = dw.GetDelegate
                End If
            End If
        ElseIf targettype.IsInterface Then
            ' A Nothing result from ModuleCast keeps the original value.
            Dim v2 As Object = factory_.ModuleCast(value, targettype, typemap_, True)
            If v2 IsNot Nothing Then value = v2
        End If
        Return value
    End Function

    ''' <summary>
    ''' Trailing optional parameters beyond the given types are not counted. For parameters (a,
    ''' Optional b, Optional c) and one type, count becomes 1 and the check passes. On success,
    ''' types is resized and filled with all the parameter types; for example, {Integer} against
    ''' (Long, String, Boolean) becomes {Long, String, Boolean}.
    ''' </summary>
    Private Function CoerceTypes(ByVal params As ParameterInfo(), ByRef types() As Type) As Boolean
        Dim count As Integer = params.Length
        'optional args, where only one overload (or one with the most args), can suppress their types in the call
        While count > 0 AndAlso count > types.Length AndAlso params(count - 1).IsOptional
            count -= 1
        End While
        If count <> types.Length Then
            Return False
        End If
        For i As Integer = 0 To count - 1
            If Not IsTypeCompatible(params(i).ParameterType, types(i)) Then
                Throw New System.InvalidCastException
            End If
        Next
        ReDim Preserve types(params.Length - 1)
        For i As Integer = 0 To types.Length - 1
            types(i) = params(i).ParameterType
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same type, an Object target, or a delegate target is always accepted. An Array source is
    ''' judged through IEnumerable. A value type and a reference type never match. Reference types
    ''' match when either is assignable to the other. Numeric and Boolean types match one another.
    ''' Nullable types are unwrapped and compared again, so Integer to Nullable(Of Integer) is
    ''' compatible.
    ''' </summary>
    Private Function IsTypeCompatible(ByVal toType As Type, ByVal fromType As Type) As Boolean
        If fromType Is toType Then
            Return True
        ElseIf toType Is GetType(Object) OrElse NetType.IsDelegate(toType) Then
            Return True
        ElseIf fromType Is GetType(Array) Then
            Return IsTypeCompatible(GetType(IEnumerable), toType)
        ElseIf NetType.IsConvertableFrom(toType, fromType) Then
            Return True
        ElseIf fromType.IsValueType <> toType.IsValueType Then
            Return False
        ElseIf Not fromType.IsValueType Then
            Return NetType.IsAssignableFrom(toType, fromType) OrElse NetType.IsAssignableFrom(fromType, toType)
        Else
            If NetBox.IsNumeric(fromType) OrElse fromType Is GetType(Boolean) Then
                Return (NetBox.IsNumeric(toType) OrElse toType Is GetType(Boolean))
            Else
                Dim convertPossible As Boolean = False
                If NetType.IsNullableType(fromType) Then
                    convertPossible = True
                    fromType = Nullable.GetUnderlyingType(fromType)
                End If
                If NetType.IsNullableType(toType) Then
                    convertPossible = True
                    toType = Nullable.GetUnderlyingType(toType)
                End If
                Return (convertPossible AndAlso IsTypeCompatible(toType, fromType))
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps only candidates without open generic parameters. For example, {Foo(Of T)(x As T),
    ''' Foo(x As Object)} becomes {Foo(x As Object)}. It returns Nothing when none or all of the
    ''' candidates are generic-free, which is what makes callers rethrow instead of recursing again.
    ''' </summary>
    Private Function RemoveMethodsWithGenericParameters(ByVal match() As MethodBase) As MethodBase()
        Dim count As Integer = 0
        For Each m As MethodBase In match
            If Not m.ContainsGenericParameters Then count += 1
        Next
        If count = 0 Or count = match.Length Then Return Nothing
        Dim match2(count - 1) As MethodBase
        count = 0
        For Each m As MethodBase In match
            If Not m.ContainsGenericParameters Then
                match2(count) = m
                count += 1
            End If
        Next
        Return match2
    End Function

End Class

End Namespace
