' Provides two helpers for late-bound calls: a dynamic property bag and a reflection Binder.
' _DynamicStructure keeps its values in a case-insensitive dictionary and serves member access and
' single-key indexing from that one store. _Binder always asks the shared default binder first.
' When that fails, it narrows ambiguous candidate lists, swaps _Delegate argument types for
' delegate parameter types, or coerces argument types and values against the first candidate, and
' then binds again. Conversions that still fail fall back to the factory's ModuleCast, using the
' type map the binder was built with.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Dynamic
Imports System.Linq.Expressions



Namespace FendaLin.Basic

  Friend Structure Reference
    Public assemb As Assembly
    Public reference As String
  End Structure

  ''' <summary>
  ''' Dynamic object whose members all live in dict_. Reads of unknown names give Nothing instead of
  ''' a binder error, because every Try* override returns True.
  ''' </summary>
  Friend Class _DynamicStructure : Inherits DynamicObject
    ''' <summary>
    ''' Names are a space-separated list matched by position to Args, and the factory wraps the
    ''' arguments before they are stored.
    ''' </summary>
    Public Shared Function Create(factoryimpl As NetFactoryImpl, names As String, Args() As Object) As Object
      Dim values = factoryimpl.WrapArray(Args)
      Return New _DynamicStructure(factoryimpl, names, values)
    End Function

    Public Sub New(factoryimpl As NetFactoryImpl, names As String, Values() As Object)
      factoryimpl_ = factoryimpl
      ' Splitting on single spaces means "x y" with {1, 2} stores x=1 and y=2, and a double space
      ' yields an empty key. More names than values makes Values(i) throw. Names that differ only
      ' in case overwrite each other, so the last one wins.
      Dim namelist() As String = names.Split(" "c)
      For i As Integer = 0 To UBound(namelist)
        Me.dict_(namelist(i)) = Values(i)
      Next
    End Sub

    Public Sub New(factoryimpl As NetFactoryImpl, dict As IDictionary(Of String, Object))
      factoryimpl_ = factoryimpl
      For Each kv In dict
        ' Unlike the name-list constructor, this one wraps each value itself as it copies it.
        Me.dict_(kv.Key) = factoryimpl.WrapObject(kv.Value)
      Next
    End Sub

    'DynamicObject overrides

    Public Overrides Function GetDynamicMemberNames() As IEnumerable(Of String)
      Return dict_.Keys
    End Function

    Public Overrides Function TryGetIndex(binder As GetIndexBinder, indexes() As Object, ByRef result As Object) As Boolean
      ' More than one index gives a Nothing name, so the read quietly returns Nothing.
      result = Me.GetValue(Me.GetName(indexes))
      Return True
    End Function

    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
      result = Me.GetValue(binder.Name)
      Return True
    End Function

    Public Overrides Function TrySetIndex(binder As SetIndexBinder, indexes() As Object, value As Object) As Boolean
      ' A write with a Nothing or empty name is dropped, yet success is still reported.
      Me.SetValue(Me.GetName(indexes), value)
      Return True
    End Function

    Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
      Me.SetValue(binder.Name, value)
      Return True
    End Function

    'Dictionary-like Get/Set

    Private Function GetName(indexes() As Object) As String
      ' The conversion uses VB string conversion rules, so an index of 5 looks up the key "5".
      If indexes.Length = 1 Then Return CType(indexes(0), String)
      Return Nothing
    End Function

    Private Function GetValue(name As String) As Object
      Dim val As Object = Nothing
      If String.IsNullOrEmpty(name) = False Then Me.dict_.TryGetValue(name, val)
      Return val
    End Function

    Private Sub SetValue(name As String, value As Object)
      If String.IsNullOrEmpty(name) = False Then Me.dict_(name) = value
    End Sub

    'formatting

    Public Overrides Function ToString() As String
      ' Produces text like {a=1, b=null}. A length above 1 means an entry already follows the
      ' opening brace, so the separator goes only between entries.
      Dim sb As New StringBuilder : sb.Append("{"c)
      For Each key In dict_.Keys
        If sb.Length > 1 Then sb.Append(", ")
        sb.Append(key) : sb.Append("="c)
        Dim val As Object = dict_(key)
        sb.Append(If(val Is Nothing, "null", val.ToString()))
      Next
      sb.Append("}"c)
      Return sb.ToString()
    End Function

    ''' <summary>
    ''' OrdinalIgnoreCase makes "Name" and "name" address the same entry.
    ''' </summary>
    Private dict_ As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private factoryimpl_ As NetFactoryImpl
  End Class

  ''' <summary>
  ''' Binder that wraps the default binder and only steps in after the default binder fails or finds
  ''' nothing.
  ''' </summary>
  Friend Class _Binder : Inherits Binder
    Shared Sub New()
      ' One default binder is shared by all instances.
      binder_ = Type.DefaultBinder
    End Sub
    Public Sub New(factoryimpl As NetFactoryImpl, type As Type, typemap() As Integer)
      factoryimpl_ = factoryimpl
      type_ = type
      ' typemap_ is forwarded to ModuleCast whenever a value must be cast to an interface or
      ' target type.
      typemap_ = typemap
    End Sub

    'pass-through for reorder, bind-to-field, select-prop

    Public Overrides Function BindToField(bindingAttr As BindingFlags, match() As FieldInfo, value As Object, culture As CultureInfo) As FieldInfo
      Try
        Return binder_.BindToField(bindingAttr, match, value, culture)
      Catch ex As MissingFieldException
        Throw
      End Try
    End Function

    Public Overrides Function BindToMethod(bindingAttr As BindingFlags, match() As MethodBase, ByRef args() As Object, modifiers() As ParameterModifier, culture As CultureInfo, names() As String, ByRef state As Object) As MethodBase
      Try
        Return binder_.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)
      Catch ex As MissingMethodException
        ' Arguments are coerced in place against only the first candidate's parameters. If the
        ' shapes don't fit, the original MissingMethodException propagates. A failure on the
        ' second bind also propagates.
        If Me.CoerceArgs(match(0).GetParameters(), args, culture) = False Then Throw
        Return binder_.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)
      Catch ex As AmbiguousMatchException
        ' Open generic candidates are dropped and binding is retried. The retry cannot loop,
        ' because a list with no generics makes RemoveMethodsWithGenericParameters return Nothing,
        ' which leads to the rethrow.
        Dim revisedMatches() As MethodBase = Me.RemoveMethodsWithGenericParameters(match)
        If revisedMatches IsNot Nothing Then Return Me.BindToMethod(bindingAttr, revisedMatches, args, modifiers, culture, names, state)
        Throw
      Catch
        Throw
      End Try
    End Function

    Public Overrides Function ChangeType(value As Object, type As Type, culture As CultureInfo) As Object
      Try
        If value IsNot Nothing Then
          Dim vartype As Type = value.GetType()
          If vartype.IsValueType Then
            ' For a value-type source, a Nullable target is unwrapped first, so Int32 to
            ' Nullable(Of Double) converts to Double.
            Dim typeunder As Type = NetTypeImpl.GetNullableUnderlyingType(type)
            If typeunder IsNot Nothing Then type = typeunder
          End If
          ' Numeric-to-numeric goes through Convert, a one-character string becomes Char, and
          ' other pairs use a conversion method found on the target type. Anything unmatched falls
          ' through to the default binder.
          If NetBoxImpl.IsNumeric([type]) Then
            If NetBoxImpl.IsNumeric(vartype) Then Return Convert.ChangeType(value, [type])
          ElseIf System.Type.GetTypeCode([type]) = TypeCode.Char Then
            If System.Type.GetTypeCode(vartype) = TypeCode.String AndAlso DirectCast(value, String).Length = 1 Then Return CChar(value)
          Else
            Dim converter As System.Reflection.MethodInfo = NetTypeImpl.GetConversionFromMethod([type], vartype)
            If converter IsNot Nothing Then Return converter.Invoke(Nothing, New Object() {value})
          End If
        End If
        Return binder_.ChangeType(value, [type], culture)
      Catch
        ' Any failure above, including an overflow from Convert, gets one more try through
        ' ModuleCast. A Nothing result rethrows the original exception.
        Dim newval As Object = factoryimpl_.ModuleCast(value, [type], typemap_, True)
        If newval IsNot Nothing Then Return newval
        Throw
      End Try
    End Function

    Public Overrides Sub ReorderArgumentArray(ByRef args() As Object, state As Object)
      binder_.ReorderArgumentArray(args, state)
    End Sub

    'select funcs

    Public Overrides Function SelectMethod(bindingAttr As BindingFlags, match() As MethodBase, types() As Type, modifiers() As ParameterModifier) As MethodBase
      Dim methodbase As MethodBase = Nothing
      Try
        methodbase = binder_.SelectMethod(bindingAttr, match, types, modifiers)
      Catch ex As AmbiguousMatchException
        Dim revisedMatches() As MethodBase = Me.RemoveMethodsWithGenericParameters(match)
        If revisedMatches IsNot Nothing Then Return Me.SelectMethod(bindingAttr, revisedMatches, types, modifiers)
        Throw
      End Try
      ' No candidate matched. Each candidate is retried with parameter types in place of _Delegate
      ' arguments that sit at delegate parameters. A candidate with fewer parameters than
      ' types.Length is passed over here.
      If methodbase Is Nothing Then
        'Try to convert _Delegate to a compatible type.
        For index As Integer = 0 To UBound(match)
          If match(index).GetParameters().Length < types.Length Then Continue For
          Dim coerced() As Type = Nothing
          ReDim coerced(UBound(types))
          Dim coerce As Boolean = False
          For i As Integer = 0 To UBound(types)
            Dim paramtype = match(index).GetParameters()(i).ParameterType
            ' For example, types {_Delegate, Int32} against parameters (Action, Int32) become
            ' {Action, Int32}, and only that one candidate is tried.
            If [types](i) Is GetType(_Delegate) AndAlso NetTypeImpl.IsDelegate(paramtype) Then
              coerce = True
              coerced(i) = paramtype
            Else
              coerced(i) = [types](i)
            End If
          Next
          If coerce Then
            methodbase = binder_.SelectMethod(bindingAttr, New MethodBase() {match(index)}, coerced, modifiers)
            If methodbase IsNot Nothing Then Return methodbase
          End If
        Next
        ' Last resort: the types are reshaped to the first candidate's parameter types. This may
        ' throw InvalidCastException instead of returning Nothing.
        If Me.CoerceTypes(match(0).GetParameters(), [types]) = False Then Return Nothing
        Return binder_.SelectMethod(bindingAttr, match, [types], modifiers)
      Else
        Return methodbase
      End If
    End Function

    Public Overrides Function SelectProperty(bindingAttr As BindingFlags, match() As PropertyInfo, returnType As Type, indexes() As Type, modifiers() As ParameterModifier) As PropertyInfo
      Dim propinfo As PropertyInfo = Nothing
      Try
        propinfo = binder_.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
      Catch ex As AmbiguousMatchException
        Throw
      End Try
      If propinfo Is Nothing Then
        ' Index types get the same last-resort reshaping against the first property's index
        ' parameters.
        If Me.CoerceTypes(match(0).GetIndexParameters(), indexes) = False Then Return Nothing
        Return binder_.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
      Else
        Return propinfo
      End If
    End Function

    Private Function CoerceArgs(params() As ParameterInfo, args() As Object, culture As CultureInfo) As Boolean
      ' Only the arguments given are typed and coerced; Nothing counts as Object.
      Dim argtypes(Math.Min(params.Length, args.Length) - 1) As Type
      For i As Integer = 0 To UBound(argtypes)
        argtypes(i) = If(args(i) Is Nothing, GetType(Object), args(i).GetType())
      Next
      If Me.CoerceTypes(params, argtypes) = False Then Return False
      ' Coerced values are written back into the caller's array, which BindToMethod then binds
      ' with.
      Dim pos As Integer = 0
      For Each p In params
        If pos > UBound(args) Then Exit For
        args(pos) = Me.CoerceArg(args(pos), p.ParameterType, culture)
        pos += 1
      Next
      Return True
    End Function

    Private Function CoerceArg(value As Object, targettype As Type, culture As CultureInfo) As Object
      If targettype.IsEnum Then
        ' Enum.ToObject turns an integral value such as 2 into the enum member with that value.
        value = System.Enum.ToObject(targettype, value)
      ElseIf targettype.IsValueType Then
        If NetTypeImpl.IsNullableType(targettype) Then targettype = NetTypeImpl.GetNullableUnderlyingType(targettype)
        value = Convert.ChangeType(value, targettype, culture)
      ElseIf NetTypeImpl.IsDelegate(targettype) Then
        ' GetIDispatchForObject adds a reference that Release balances after the factory builds
        ' the delegate wrapper. If no wrapper or inner delegate comes back, the value passes
        ' through unchanged.
        Dim idisp As IntPtr = Marshal.GetIDispatchForObject(value)
        Dim netboxdel = factoryimpl_.CreateNetDelegate(idisp, targettype)
        Marshal.Release(idisp)
        If netboxdel IsNot Nothing Then
          Dim idel = TryCast(netboxdel.GetValueRaw(), _DelegateWrapper)
          If idel IsNot Nothing Then value = idel.GetDelegate()
        End If
      ElseIf targettype.IsInterface Then
        ' An interface target keeps the original value when ModuleCast returns Nothing.
        Dim newvalue As Object = factoryimpl_.ModuleCast(value, targettype, typemap_, True)
        If newvalue IsNot Nothing Then value = newvalue
      End If
      Return value
    End Function

    Private Function CoerceTypes(params() As ParameterInfo, ByRef types() As Type) As Boolean
      Dim argpos As Integer = params.Length
      ' Trailing optional parameters beyond the supplied count are skipped. For (a, b, Optional c,
      ' Optional d): 2 types gives argpos 4→3→2, a match. 1 type stops at 2, because b is
      ' required, so it fails. 5 types fails at once.
      While argpos > 0 AndAlso argpos > types.Length AndAlso params(argpos - 1).IsOptional
        argpos -= 1
      End While
      If argpos <> types.Length Then Return False
      For pos As Integer = 0 To argpos - 1
        ' A mismatch throws rather than returning False, so binding ends there instead of trying
        ' other candidates.
        If IsTypeCompatible(params(pos).ParameterType, types(pos)) = False Then Throw New InvalidCastException()
      Next
      ' After the check, types is padded to the full parameter count, and every entry becomes the
      ' declared parameter type, optional ones included.
      ReDim Preserve types(params.Length - 1)
      For pos As Integer = 0 To types.Length - 1
        types(pos) = params(pos).ParameterType
      Next
      Return True
    End Function

    Private Function IsTypeCompatible(toType As Type, fromType As Type) As Boolean
      If toType Is fromType Then Return True
      ' Object and delegate parameters accept any argument type here. Delegates are converted
      ' later by CoerceArg.
      If toType Is GetType([Object]) OrElse NetTypeImpl.IsDelegate(toType) Then Return True
      If fromType Is GetType([Array]) Then Return IsTypeCompatible(GetType(IEnumerable), toType)

      If NetTypeImpl.IsConvertableFrom(toType, fromType) Then Return True
      If fromType.IsValueType <> toType.IsValueType Then Return False
      ' Reference types pass if assignable in either direction, so a base-typed argument may still
      ' go to a derived parameter.
      If fromType.IsValueType = False Then Return NetTypeImpl.IsAssignableFrom(toType, fromType) OrElse NetTypeImpl.IsAssignableFrom(fromType, toType)
      If NetBoxImpl.IsNumeric(fromType) Then Return NetBoxImpl.IsNumeric(toType)

      Dim foundnull As Boolean = False
      ' Nullable on either side is unwrapped once, and the pair is then checked again. Without any
      ' Nullable, value types that reach this point are incompatible.
      If NetTypeImpl.IsNullableType(fromType) Then foundnull = True : fromType = NetTypeImpl.GetNullableUnderlyingType(fromType)
      If NetTypeImpl.IsNullableType(toType) Then foundnull = True : toType = NetTypeImpl.GetNullableUnderlyingType(toType)

      Return foundnull AndAlso IsTypeCompatible(toType, fromType)
    End Function

    Private Function RemoveMethodsWithGenericParameters(match() As MethodBase) As MethodBase()
      Dim matchcount As Integer = 0
      For Each item In match
        If item.ContainsGenericParameters = False Then matchcount += 1
      Next
      ' Nothing signals that there is nothing to narrow: either every candidate is generic or none
      ' is. Otherwise three candidates with one generic yield a two-element array.
      If matchcount = 0 Or matchcount = match.Length Then Return Nothing
      Dim matcharray(matchcount - 1) As MethodBase
      matchcount = 0
      For Each item In match
        If item.ContainsGenericParameters = False Then matcharray(matchcount) = item : matchcount += 1
      Next
      Return matcharray
    End Function

    Private Shared binder_ As Binder
    Private type_ As Type
    Private typemap_() As Integer
    Private factoryimpl_ As NetFactoryImpl


  End Class

End Namespace
