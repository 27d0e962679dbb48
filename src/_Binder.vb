' Extends the default reflection binder so that calls from a loosely typed caller can still reach
' .NET members whose signatures do not match exactly. Every binding, selection and conversion goes
' to Type.DefaultBinder first, and the fallbacks run only when it fails. For methods and
' properties, the fallback checks the argument types against the first candidate's parameters with
' CoerceTypes and IsTypeCompatible, converts the values with CoerceArg, and retries the default
' binder. When the default binder reports an ambiguous match, candidates with open generic
' parameters are dropped and binding is repeated. ChangeType adds Boolean-to-number, one-character
' string, interface and conversion-operator handling before falling back to the default
' conversion.
Imports System
Imports System.Globalization
Imports System.Reflection

Namespace FendaLin.Basic

    Friend Class _Binder
        Inherits Binder

        ''' <summary>
        ''' Stores the factory and type map that ModuleCast needs for interface conversions in
        ''' ChangeType and CoerceArg.
        ''' </summary>
        Sub New(factory As NetFactory, _
                type As Type, _
                typemap() As Integer)
            factory_ = factory
            type_ = type
            typemap_ = typemap
        End Sub

        Public Overrides Function BindToField(bindingAttr As BindingFlags, _
                                              match As FieldInfo(), _
                                              value As Object, _
                                              culture As CultureInfo) As FieldInfo
            Try
                ' Field binding gets no extra coercion; the default binder's result or
                ' MissingFieldException is passed on unchanged.
                Return binder_.BindToField(bindingAttr, match, value, culture)

            Catch ex As MissingFieldException
                Throw
            End Try
        End Function

        Public Overrides Function BindToMethod(bindingAttr As BindingFlags, _
                                               match As MethodBase(), _
                                               ByRef args() As Object, _
                                               modifiers As ParameterModifier(), _
                                               culture As CultureInfo, _
                                               names As String(), _
                                               ByRef state As Object) As MethodBase
            Try
                ' The default binder always gets the first attempt, so coercion is paid for only
                ' when exact binding fails.
                Return binder_.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)

            Catch ex As MissingMethodException
                ' Args do not match.
                ' See if we can create an argument collection to match.
                If CoerceArgs(match(0).GetParameters(), args, culture) Then
                    ' CoerceArgs checks against the first candidate's parameters only, and it
                    ' rewrites the ByRef args in place, so both this retry and the caller see the
                    ' converted values; an incompatible argument makes CoerceTypes throw
                    ' InvalidCastException out of this handler.
                    Return binder_.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)
                Else
                    Throw
                End If

            Catch ex As AmbiguousMatchException
                ' Error if generic types return ambiguous constructor match
                Dim newmatch() As System.Reflection.MethodBase = RemoveMethodsWithGenericParameters(match)
                If Not newmatch Is Nothing Then
                    ' The recursion ends because RemoveMethodsWithGenericParameters returns
                    ' Nothing unless it actually removed candidates, so each pass works on a
                    ' strictly shorter list.
                    Return BindToMethod(bindingAttr, newmatch, args, modifiers, culture, names, state)
                Else
                    Throw
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Overrides Function ChangeType(value As Object, _
                                             type As Type, _
                                             culture As CultureInfo) As Object
            Try
                ' A Nothing value skips all special cases and goes straight to the default binder.
                If value IsNot Nothing Then
                    Dim fromType = value.GetType()

                    ' For a value-type source, a Nullable target is unwrapped. For example,
                    ' converting 5 to Integer? is done as a conversion to Integer.
                    If fromType.IsValueType Then
                        Dim nullabletype = System.Nullable.GetUnderlyingType(type)
                        If nullabletype IsNot Nothing Then type = nullabletype
                    End If

                    If NetBox.IsNumeric(type) Then
                        If Type.GetTypeCode(fromType) = TypeCode.Boolean Then
                            ' Follows the Visual Basic convention that True becomes -1 and False
                            ' becomes 0, so True converted to Double gives -1.0.
                            Return Convert.ChangeType(If(CBool(value), -1, 0), type)
                        ElseIf NetBox.IsNumeric(fromType) Then
                            Return Convert.ChangeType(value, type)
                        End If

                    ElseIf Type.GetTypeCode(type) = TypeCode.Char Then
                        ' Only a string of exactly one character becomes a Char; "AB" falls
                        ' through to the default binder.
                        If Type.GetTypeCode(fromType) = TypeCode.String AndAlso
                            CStr(value).Length = 1 Then
                            Return CChar(value)
                        End If

                    Else
                        If type.IsInterface Then
                            ' Interface targets are tried through the factory's ModuleCast with
                            ' this binder's type map; a Nothing result falls through to the
                            ' conversion-operator search.
                            Dim target = factory_.ModuleCast(value, type, typemap_, True)
                            If target IsNot Nothing Then Return target
                        End If

                        Dim op = NetType.GetConversionFromMethod(type, fromType)
                        If op IsNot Nothing Then
                            ' The conversion operator is shared, so it is invoked with no target
                            ' instance and the value as its single argument.
                            Return op.Invoke(Nothing, New Object() {value})
                        End If
                    End If
                End If

                ' Reached for Nothing values and for every branch above that found no conversion,
                ' such as a string going to a numeric type.
                Return binder_.ChangeType(value, type, culture)

            Catch ex As NotSupportedException
                ' Rethrown with the source type's full name, or "Nothing" for a null value, and
                ' the target type's name added to the message.
                Throw New NotSupportedException(
                          ex.Message + " Can't convert " +
                          If(value?.GetType()?.FullName, "Nothing") +
                          " to " + type.FullName + ".")
            End Try
        End Function

        Public Overrides Sub ReorderArgumentArray(ByRef args() As Object, _
                                                  state As Object)
            ' Passes straight through, because the state object comes from the default binder's
            ' BindToMethod.
            binder_.ReorderArgumentArray(args, state)
        End Sub

        Public Overrides Function SelectMethod(bindingAttr As BindingFlags, _
                                               match() As MethodBase, _
                                               types() As Type, _
                                               modifiers() As ParameterModifier) As MethodBase
            ' Get the default selection.
            Dim _method As MethodBase = Nothing
            Try
                _method = binder_.SelectMethod(bindingAttr, match, types, modifiers)
            Catch ex As AmbiguousMatchException
                ' Error if generic types return ambiguous constructor match
                Dim newmatch() As System.Reflection.MethodBase = RemoveMethodsWithGenericParameters(match)
                If Not newmatch Is Nothing Then
                    ' Recursion ends for the same reason as in BindToMethod: each retry has fewer
                    ' candidates, or the exception is rethrown.
                    Return SelectMethod(bindingAttr, newmatch, types, modifiers)
                Else
                    Throw
                End If
            End Try

            If _method Is Nothing Then

                ' First fallback: an argument typed as _Delegate may stand for any delegate-typed
                ' parameter, so each candidate is checked for such positions.
                For i As Integer = 0 To UBound(match)
                    ' A candidate with fewer parameters than types is passed over.
                    If match(i).GetParameters().Length < types.Length Then Continue For
                    Dim argTypes() As Type = Nothing

                    ReDim argTypes(UBound(types))
                    Dim IsDelegate As Boolean = False
                    For index = 0 To UBound(types)
                        ' Indexing the parameters by argument position is within range, because
                        ' candidates with fewer parameters than argument types were skipped above.
                        Dim argType = match(i).GetParameters()(index).ParameterType
                        If types(index) Is GetType(_Delegate) AndAlso
                            NetType.IsDelegate(argType) Then
                            IsDelegate = True
                            argTypes(index) = argType
                        Else
                            argTypes(index) = types(index)
                        End If
                    Next

                    If IsDelegate Then
                        ' Only candidates where a substitution happened are retried, one at a
                        ' time, so the first candidate that matches wins.
                        _method = binder_.SelectMethod(bindingAttr, New MethodBase() {match(i)}, argTypes, modifiers)
                        If _method IsNot Nothing Then Return _method
                    End If
                Next
                ' Try again with different argument types.
                If (Not CoerceTypes(match(0).GetParameters(), types)) Then Return Nothing

                ' CoerceTypes has replaced types with the first candidate's full parameter list,
                ' so this retry asks for that exact signature. A count mismatch returns Nothing,
                ' and an incompatible type throws InvalidCastException.
                Return binder_.SelectMethod(bindingAttr, match, types, modifiers)
            Else
                Return _method
            End If
        End Function

        Public Overrides Function SelectProperty(bindingAttr As BindingFlags, _
                                                 match() As PropertyInfo, _
                                                 returnType As Type, _
                                                 indexes() As Type, _
                                                 modifiers() As ParameterModifier) As PropertyInfo

            ' Get the default selection.
            Dim _property As PropertyInfo = Nothing
            Try
                _property = binder_.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
            Catch ex As AmbiguousMatchException
                ' Unlike SelectMethod, an ambiguous property match gets no generic filtering and
                ' is passed on as is.
                Throw
            End Try

            If _property Is Nothing Then
                ' Try again with different argument types.
                If (Not CoerceTypes(match(0).GetIndexParameters(), indexes)) Then Return Nothing

                ' Works like the method fallback, but uses the first property's index parameters
                ' in place of method parameters.
                Return binder_.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
            Else
                Return _property
            End If

        End Function

        ''' <summary>
        ''' Checks the arguments against the given parameters and, if they fit, converts each
        ''' argument in place. Returns False only when the argument count cannot be matched.
        ''' </summary>
        Private Function CoerceArgs(params() As System.Reflection.ParameterInfo, _
                                    args() As Object, _
                                    culture As CultureInfo) As Boolean
            ' Coerce the argument types given; Nothing counts as Object.
            Dim argTypes(Math.Min(params.Length, args.Length) - 1) As Type
            For i As Integer = 0 To UBound(argTypes)
                ' A Nothing argument has no runtime type, so it is checked as Object.
                argTypes(i) = If(args(i) Is Nothing, GetType(Object), args(i).GetType)
            Next

            ' Get list of compatible types.
            If Not CoerceTypes(params, argTypes) Then Return False

            ' Coerce Args to Compatible Type
            Dim index As Integer = 0
            ' Conversion starts only after CoerceTypes has accepted the type list, and it stops at
            ' the last supplied argument, so trailing optional parameters are left for the binder
            ' to fill.
            For Each p As System.Reflection.ParameterInfo In params
                If index > UBound(args) Then Exit For
                args(index) = CoerceArg(args(index), p.ParameterType, culture)
                index = index + 1
            Next
            Return True
        End Function

        ''' <summary>
        ''' Converts a single value to a parameter's type. When no rule applies, the value is
        ''' returned unchanged.
        ''' </summary>
        Private Function CoerceArg(value As Object, targettype As Type, culture As CultureInfo) As Object
            Dim fromtype As Type = GetType(Object)
            If value IsNot Nothing Then fromtype = value.GetType()

            If targettype.IsEnum Then
                ' Enum targets are built from the value's underlying number with Enum.ToObject.
                value = [Enum].ToObject(targettype, value)

            ElseIf targettype.IsValueType Then
                If NetType.IsNullableType(targettype) Then targettype = Nullable.GetUnderlyingType(targettype)
                ' Nullable targets are unwrapped first, because Convert.ChangeType cannot target a
                ' Nullable type directly; the culture governs string parsing.
                value = Convert.ChangeType(value, targettype, culture)
                ' Convert turns True into 1, so it is flipped to the Visual Basic value -1. For
                ' example, True passed to an Integer parameter arrives as -1.
                If NetBox.IsNumeric(targettype) AndAlso
                    fromtype Is GetType(Boolean) AndAlso
                    value = 1 Then value = -1

                ' Handle the delegate conversion.

            ElseIf NetType.IsDelegate(targettype) Then
                ' GetIUnknownForObject adds a COM reference, and the Release after
                ' CreateNetDelegate balances it, so the order create-then-release must stay.
                Dim iunknown As IntPtr = Runtime.InteropServices.Marshal.GetIUnknownForObject(value)
                Dim obj = factory_.CreateNetDelegate(iunknown, targettype)
                Runtime.InteropServices.Marshal.Release(iunknown)
                If obj IsNot Nothing Then
                    ' The value is replaced only when the factory's result wraps a
                    ' _DelegateWrapper; otherwise the original object is passed on.
                    Dim d = TryCast(obj.GetValueRaw(), _DelegateWrapper)
                    If d IsNot Nothing Then value = d.GetDelegate()
                End If

            ElseIf targettype.IsInterface Then
                ' When ModuleCast yields Nothing, the original value is kept and the binder
                ' decides whether it fits.
                Dim target = factory_.ModuleCast(value, targettype, typemap_, True)
                If target IsNot Nothing Then value = target
            End If

            Return value
        End Function

        Private Function CoerceTypes(params() As System.Reflection.ParameterInfo, _
                                     ByRef types() As Type) As Boolean
            ' Trailing optional parameters beyond the supplied types are dropped from the count.
            ' For example, parameters (a, Optional b, Optional c) with one type give paramCount 1,
            ' which matches.
            Dim paramCount = params.Length
            While paramCount > 0 AndAlso
                paramCount > types.Length AndAlso
                params(paramCount - 1).IsOptional
                paramCount -= 1
            End While
            ' After optional trimming, the counts must be equal; two types against one required
            ' parameter fail here.
            If paramCount <> types.Length Then Return False

            ' Replace argument type with compatible type in the delegate.
            For i As Integer = 0 To paramCount - 1
                If Not IsTypeCompatible(params(i).ParameterType, types(i)) Then
                    ' A supplied type that cannot fit its parameter throws rather than returning
                    ' False, so callers stop trying coercion at once.
                    Throw New InvalidCastException
                End If
            Next
            ' The array is resized to the full parameter list, optional parameters included, and
            ' every entry takes the parameter's declared type, so the default binder's retry sees
            ' an exact signature.
            ReDim Preserve types(params.Length - 1)
            For i As Integer = 0 To types.Length - 1
                types(i) = params(i).ParameterType
            Next
            Return True
        End Function

        Private Function IsTypeCompatible(toType As Type, _
                                          fromType As Type) As Boolean
            ' The checks run from cheapest to broadest: identity, an Object target, and delegate
            ' targets (which CoerceArg converts later) are all accepted at once.
            If toType Is fromType Then Return True

            If toType Is GetType(Object) Then Return True

            If NetType.IsDelegate(toType) Then Return True

            ' A System.Array source is checked again with IEnumerable as the target and the
            ' parameter type as the source.
            If fromType Is GetType(System.Array) Then Return IsTypeCompatible(GetType(System.Collections.IEnumerable), toType)

            If NetType.IsConvertableFrom(toType, fromType) Then Return True

            ' Past the convertibility check, a value type and a reference type never match.
            If fromType.IsValueType <> toType.IsValueType Then Return False

            If Not fromType.IsValueType Then
                ' Assignability in either direction is accepted, so a base-typed argument may be
                ' passed where a derived type is expected.
                Return NetType.IsAssignableFrom(toType, fromType) OrElse
                       NetType.IsAssignableFrom(fromType, toType)
            End If

            ' Numbers and Booleans are treated as interchangeable, matching the Boolean-to-number
            ' conversions in ChangeType and CoerceArg.
            If NetBox.IsNumeric(fromType) OrElse
               fromType Is GetType(Boolean) Then
                Return NetBox.IsNumeric(toType) OrElse
                       toType Is GetType(Boolean)
            End If

            ' Handle nullable Types
            Dim nullable As Boolean = False
            ' Nullable wrappers on either side are unwrapped and the check is repeated on the
            ' underlying types; if neither side was nullable, the result is False.
            If NetType.IsNullableType(fromType) Then
                nullable = True
                fromType = System.Nullable.GetUnderlyingType(fromType)
            End If
            If NetType.IsNullableType(toType) Then
                nullable = True
                toType = System.Nullable.GetUnderlyingType(toType)
            End If
            If nullable Then
                Return IsTypeCompatible(toType, fromType)
            Else
                Return False
            End If
        End Function

        Private Function RemoveMethodsWithGenericParameters(match() As System.Reflection.MethodBase) As System.Reflection.MethodBase()
            Dim Count As Integer = 0
            For Each m As System.Reflection.MethodBase In match
                If m.ContainsGenericParameters = False Then
                    Count += 1
                End If
            Next
            ' Returning Nothing when all or none of the candidates are non-generic tells callers
            ' to rethrow, because retrying the same list would recurse without end.
            If Count = 0 Or Count = match.Length Then
                ' No valid methods or no nongeneric methods to remove
                Return Nothing
            End If
            Dim newmatch(Count - 1) As System.Reflection.MethodBase
            Count = 0
            For Each m As System.Reflection.MethodBase In match
                If m.ContainsGenericParameters = False Then
                    newmatch(Count) = m
                    Count += 1
                End If
            Next
            Return newmatch
        End Function

        ''' <summary>
        ''' One default binder is shared by all instances and does the real binding work.
        ''' </summary>
        Private Shared ReadOnly binder_ As Binder = Type.DefaultBinder
        Private factory_ As NetFactory
        Private type_ As Type
        ''' <summary>
        ''' Passed to ModuleCast with each interface conversion.
        ''' </summary>
        Private typemap_() As Integer
    End Class
End Namespace
