Imports System.Dynamic
Imports System.Text

Namespace FendaLin.Basic

''' <summary>
''' Script array: the indexed sibling of _DynamicStructure. Values are read and written by index,
''' and Length gives their count.
''' </summary>
Friend Class _DynamicArray : Inherits DynamicObject
    Public Shared Function Create(factoryimpl As NetFactoryImpl, values() As Object) As Object
        Return New _DynamicArray(factoryimpl.WrapArray(values))
    End Function

    Public Sub New(values() As Object)
        ' WrapArray gives Nothing for no values.
        values_ = If(values, New Object() {})
    End Sub

    'DynamicObject overrides

    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
        If Not String.Equals(binder.Name, "Length", StringComparison.OrdinalIgnoreCase) Then Return False
        result = values_.Length
        Return True
    End Function

    Public Overrides Function TryGetIndex(binder As GetIndexBinder, indexes() As Object, ByRef result As Object) As Boolean
        ' Anything but exactly one index reads as Nothing, and writes with it are ignored.
        If indexes.Length = 1 Then result = values_(CInt(indexes(0))) Else result = Nothing
        Return True
    End Function

    Public Overrides Function TrySetIndex(binder As SetIndexBinder, indexes() As Object, value As Object) As Boolean
        If indexes.Length = 1 Then values_(CInt(indexes(0))) = value
        Return True
    End Function

    'formatting

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder : sb.Append("{"c)
        For Each val As Object In values_
            ' Length above 1 means an entry follows the brace, e.g. {1, null}.
            If sb.Length > 1 Then sb.Append(", ")
            sb.Append(If(val Is Nothing, "null", val.ToString()))
        Next
        sb.Append("}"c)
        Return sb.ToString()
    End Function

    Private values_() As Object
End Class

End Namespace
