' An assembly opted in to the scriptable rules: only its types and members marked Scriptable are
' open to scripts.
<Assembly: Scripted.Scriptable>

Namespace Scripted

    ''' <summary>The marker: the rules know it by its TypeId alone.</summary>
    <AttributeUsage(AttributeTargets.All)>
    Public NotInheritable Class ScriptableAttribute
        Inherits Attribute

        Public Overrides ReadOnly Property TypeId As Object
            Get
                Return New Guid("542F6A10-6097-445A-B09E-A248863C2873")
            End Get
        End Property
    End Class

    <Scriptable>
    Public Class Marked
        Public Function Hello() As String
            Return "hello"
        End Function

        Public Function Hidden() As Unmarked
            Return New Unmarked
        End Function

        Public Function Anything() As Object
            Return New Unmarked
        End Function
    End Class

    Public Class Unmarked
    End Class

End Namespace
