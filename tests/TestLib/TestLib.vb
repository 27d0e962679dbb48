Namespace TestLib

    ''' <summary>
    ''' A documented   widget.
    ''' </summary>
    Public Class Widget
        ''' <summary>Appends a part and gives the new count.</summary>
        Public Function AppendPart(ByVal part As String) As Integer
            Return part.Length
        End Function

        ''' <summary>The size in parts.</summary>
        Public Property Size As Integer

        Public Event Changed As EventHandler

        Public Shared Function Create() As Widget
            Return New Widget
        End Function

        ''' <summary>A part of a widget.</summary>
        Public Class Inner
            Public Class Leaf
            End Class
        End Class
    End Class

    Public Interface IShape
        Function Area() As Double
    End Interface

    Public Enum Color As Byte
        Red
        Green
    End Enum

    Public Class Holder(Of T)
        Public Value As T
    End Class

    Public Module WidgetExtensions
        ''' <summary>Gives twice n.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function Twice(ByVal w As Widget, ByVal n As Integer) As Integer
            Return 2 * n
        End Function
    End Module

    ' Also defined by TestLib2: ambiguous when both are referenced.
    ''' <summary>One of two.</summary>
    Public Class Twin
    End Class

End Namespace
