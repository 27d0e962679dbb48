' Holds named values in a case-insensitive dictionary and exposes them through the dynamic runtime
' as members or as single-key indexes. It can be built from a space-separated name list paired by
' position with factory-wrapped arguments, or from an existing dictionary whose values are wrapped
' one by one. Reads of unknown or invalid names return Nothing instead of failing, and writes with
' such names are ignored. ToString lists the pairs as {name=value, ...}.
Imports System.Collections.Generic
Imports System.Dynamic
Imports System.Text

Namespace FendaLin.Basic

    Friend Class _DynamicStructure
        Inherits DynamicObject

        Shared Function Create(factory As NetFactory, names As String, Args() As Object) As Object

            ' Arguments are wrapped by the factory before they are stored, just as the dictionary
            ' constructor wraps each value.
            Dim values = factory.WrapArray(Args)
            Return New _DynamicStructure(factory, names, values)

        End Function

        Public Sub New(factory As NetFactory, names As String, Values() As Object)
            factory_ = factory
            ' Names are split on single spaces and paired by position with Values, which must have
            ' at least as many entries as there are names; extra values are ignored, and repeated
            ' names overwrite earlier ones regardless of case.
            Dim s() As String = names.Split(" "c)
            For i = 0 To UBound(s)
                dict_(s(i)) = Values(i)
            Next
        End Sub

        Public Sub New(factory As NetFactory, dict As IDictionary(Of String, Object))
            factory_ = factory
            For Each kvp As KeyValuePair(Of String, Object) In dict
                dict_(kvp.Key) = factory.WrapObject(kvp.Value)
            Next
        End Sub

        ' Return names of the members (members, properties, fields, and events 
        ' defined in the object instance itself and in its derived type). 
        Public Overrides Function GetDynamicMemberNames() As IEnumerable(Of String)
            ' Returns the dictionary's live key collection, so later member assignments appear in
            ' it.
            Return dict_.Keys
        End Function

        Private Function GetName(indexes() As Object) As String
            ' Only a single index can name a member; any other count yields Nothing, so the read
            ' returns Nothing and the write is ignored.
            If indexes.Length <> 1 Then Return Nothing
            Return indexes(0)
        End Function

        Private Function GetValue(name As String) As Object
            Dim result As Object = Nothing
            If Not String.IsNullOrEmpty(name) Then dict_.TryGetValue(name, result)
            Return result
        End Function

        Private Sub SetValue(name As String, value As Object)
            If Not String.IsNullOrEmpty(name) Then dict_(name) = value
        End Sub

        Public Overrides Function TryGetIndex(binder As Dynamic.GetIndexBinder, _
                                              indexes() As Object, _
                                              ByRef result As Object) As Boolean
            result = GetValue(GetName(indexes))
            ' Always reports success, so a missing member reads as Nothing rather than raising a
            ' binder error.
            Return True
        End Function

        Public Overrides Function TryGetMember(binder As Dynamic.GetMemberBinder, _
                                               ByRef result As Object) As Boolean
            result = GetValue(binder.Name)
            Return True
        End Function

        Public Overrides Function TrySetIndex(binder As Dynamic.SetIndexBinder, _
                                              indexes() As Object, _
                                              value As Object) As Boolean
            SetValue(GetName(indexes), value)
            Return True
        End Function

        Public Overrides Function TrySetMember(binder As Dynamic.SetMemberBinder, _
                                               value As Object) As Boolean
            SetValue(binder.Name, value)
            Return True
        End Function

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder
            sb.Append("{")
            For Each name As String In dict_.Keys
                ' A separator is added only after the opening brace and the first pair, so two
                ' entries print as {x=1, y=null}.
                If sb.Length > 1 Then sb.Append(", ")
                sb.Append(name)
                sb.Append("=")
                Dim value = dict_(name)
                sb.Append(If(value Is Nothing, "null", value.ToString()))
            Next
            sb.Append("}")
            Return sb.ToString()
        End Function

        Private factory_ As NetFactory
        ''' <summary>
        ''' Case-insensitive keys let obj.Name and obj("NAME") refer to the same entry.
        ''' </summary>
        Private dict_ As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Class
End Namespace
