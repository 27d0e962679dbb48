' Wraps Visual Basic's operators and runtime string, math and type functions as Object-in,
' Object-out functions, so callers can apply them to values whose types are known only at run
' time. Each operator here is resolved by the late binder from the operands' actual types. A
' shared sentinel instance, NullableNothing, marks a null-like value: Not_ passes it through, and
' TypeName_ reports it as Nothing. Enum values are turned into their underlying integer before
' Abs_, Fix_ and Int_ use them. SetOp_ applies a compound assignment, chosen by an integer code,
' to a variable passed by reference.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.CompilerServices.Operators

Namespace FendaLin.Basic
''' <summary>
''' An empty class; its one instance serves as a marker that is compared by reference.
''' </summary>
Friend Class NullableNothing
End Class

Module Util
    ''' <summary>
    ''' Returns the single instance created when the module loads. Checks use Is, so a separately
    ''' created NullableNothing would never match.
    ''' </summary>
    Friend ReadOnly Property NullableNothing() As NullableNothing
        Get
            Return NullableNothing_
        End Get
    End Property
    Private NullableNothing_ As New NullableNothing


    Public Function Abs_(ByVal obj As Object) As Object
        ' Enums are converted first, so the comparison and negation below work on a plain number.
        obj = ConvertEnumToInt_(obj)
        ' IIf evaluates both branches, so -obj is computed even when obj is non-negative. For
        ' example, -5 fails the test and returns 5.
        Return IIf(obj >= 0, obj, -obj)
    End Function

    Public Function Asc_(ByVal obj As Object) As Object
        Return Asc(obj)
    End Function

    Public Function AscW_(ByVal obj As Object) As Object
        Return AscW(obj)
    End Function

    Public Function Atan_(ByVal obj As Object) As Object
        Return Math.Atan(obj)
    End Function

    Public Function Chr_(ByVal obj As Object) As Object
        Return Chr(obj)
    End Function

    Public Function ChrW_(ByVal obj As Object) As Object
        Return ChrW(obj)
    End Function

    ''' <summary>
    ''' Nothing and non-enum values come back unchanged. An enum comes back as a boxed value of its
    ''' underlying integral type, made by Convert.ChangeType.
    ''' </summary>
    Public Function ConvertEnumToInt_(ByVal obj As Object) As Object
        If obj Is Nothing OrElse Not obj.GetType().IsEnum Then
            Return obj
        Else
            Return System.Convert.ChangeType(obj, [Enum].GetUnderlyingType(obj.GetType))
        End If
    End Function

    Public Function Cos_(ByVal obj As Object) As Object
        Return Math.Cos(obj)
    End Function

    Public Function Exp_(ByVal obj As Object) As Object
        Return Math.Exp(obj)
    End Function

    Public Function Fix_(ByVal obj As Object) As Object
        Return Microsoft.VisualBasic.Fix(ConvertEnumToInt_(obj))
    End Function

    Public Function Int_(ByVal obj As Object) As Object
        Return Microsoft.VisualBasic.Int(ConvertEnumToInt_(obj))
    End Function

    Public Function LCase_(ByVal obj As Object) As Object
        Return LCase(obj)
    End Function

    Public Function Log_(ByVal obj As Object) As Object
        Return Math.Log(obj)
    End Function

    Public Function LTrim_(ByVal obj As Object) As Object
        Return LTrim(obj)
    End Function

    Public Function Neg_(ByVal obj As Object) As Object
        Return -obj
    End Function

    Public Function Not_(ByVal obj As Object) As Object
        ' The sentinel is returned as-is, so negating an unknown value stays unknown instead of
        ' reaching the late-bound Not.
        If obj Is NullableNothing_ Then
            Return NullableNothing_
        Else
            Return Not obj
        End If
    End Function

    Public Function Pos_(ByVal obj As Object) As Object
        Return +obj
    End Function

    Public Function RTrim_(ByVal obj As Object) As Object
        Return RTrim(obj)
    End Function

    ''' <summary>
    ''' Returns an Integer, not Object. For example, -2.5 gives -1, 7 gives 1 and 0 gives 0.
    ''' </summary>
    Public Function Sgn_(ByVal obj As Object) As Integer
        If obj < 0 Then
            Return -1
        ElseIf obj > 0 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Function Sin_(ByVal obj As Object) As Object
        Return Math.Sin(obj)
    End Function

    Public Function Space_(ByVal obj As Object) As Object
        Return Space(obj)
    End Function

    Public Function Sqrt_(ByVal obj As Object) As Object
        Return Math.Sqrt(obj)
    End Function

    Public Function StrReverse_(ByVal obj As Object) As Object
        Return StrReverse(obj)
    End Function

    Public Function SystemTypeName_(ByVal obj As Object) As Object
        Return SystemTypeName(obj)
    End Function

    Public Function Tan_(ByVal obj As Object) As Object
        Return Math.Tan(obj)
    End Function

    Public Function Trim_(ByVal obj As Object) As Object
        Return Trim(obj)
    End Function

    Public Function TypeName_(ByVal obj As Object) As Object
        ' Callers see the sentinel's type name as the same one they would get for a real Nothing.
        If obj Is NullableNothing Then
            Return TypeName(Nothing)
        Else
            Return TypeName(obj)
        End If
    End Function

    Public Function UCase_(ByVal obj As Object) As Object
        Return UCase(obj)
    End Function

    Public Function VBTypeName_(ByVal obj As Object) As Object
        Return VbTypeName(obj)
    End Function

    Public Function Pow_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 ^ obj2
    End Function

    Public Function Mul_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 * obj2
    End Function

    Public Function Div_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 / obj2
    End Function

    ''' <summary>
    ''' Integer division truncates: 7 \ 2 gives 3, while Div_(7, 2) gives 3.5.
    ''' </summary>
    Public Function IDv_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 \ obj2
    End Function

    ''' <summary>
    ''' The sign of the result follows the dividend, so -7 Mod 3 gives -1.
    ''' </summary>
    Public Function Mod_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 Mod obj2
    End Function

    Public Function Add_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 + obj2
    End Function

    Public Function Sub_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 - obj2
    End Function

    ''' <summary>
    ''' Late-bound shifts mask the count to the operand's bit width, so an Integer shifted left by
    ''' 33 behaves like a shift by 1.
    ''' </summary>
    Public Function Shl_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 << obj2
    End Function

    Public Function Shr_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 >> obj2
    End Function

    Public Function LT_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return obj1 < obj2
    End Function

    Public Function LE_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return obj1 <= obj2
    End Function

    Public Function GT_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return obj1 > obj2
    End Function

    Public Function GE_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return obj1 >= obj2
    End Function

    Public Function EQ_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return obj1 = obj2
    End Function

    Public Function NE_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return obj1 <> obj2
    End Function

    ''' <summary>
    ''' On integers this is bitwise (6 And 3 gives 2); on Booleans it is logical.
    ''' </summary>
    Public Function And_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 And obj2
    End Function

    ''' <summary>
    ''' Both arguments have already been evaluated by the time this runs. Short-circuiting only
    ''' skips the second CBool when the first is False.
    ''' </summary>
    Public Function AndAlso_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return CBool(obj1) AndAlso CBool(obj2)
    End Function

    Public Function Or_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 Or obj2
    End Function

    Public Function OrElse_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return CBool(obj1) OrElse CBool(obj2)
    End Function

    Public Function Xor_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 Xor obj2
    End Function

    ''' <summary>
    ''' &amp; always converts both sides to strings: Cat_(1, 2) gives "12", while Add_(1, 2) gives
    ''' 3.
    ''' </summary>
    Public Function Cat_(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        Return obj1 & obj2
    End Function

    Public Function Is_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        ' Empty arrays count as Nothing. Is_(empty array, Nothing) is therefore True, and so is
        ' Is_ of two different empty arrays. Non-empty arrays still compare by reference.
        If TypeOf (obj1) Is Array AndAlso obj1.Length = 0 Then obj1 = Nothing
        If TypeOf (obj2) Is Array AndAlso obj2.Length = 0 Then obj2 = Nothing
        Return obj1 Is obj2
    End Function

    Public Function IsNot_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        ' Uses the same normalization as Is_, so the result is always the exact negation of Is_
        ' for the same arguments.
        If TypeOf (obj1) Is Array AndAlso obj1.Length = 0 Then obj1 = Nothing
        If TypeOf (obj2) Is Array AndAlso obj2.Length = 0 Then obj2 = Nothing
        Return obj1 IsNot obj2
    End Function

    ''' <summary>
    ''' obj2 is the pattern: "abc" Like "a*" is True.
    ''' </summary>
    Public Function Like_(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Return obj1 Like obj2
    End Function

    ''' <summary>
    ''' kind picks the operator: 3 to 11 map to +=, -=, *=, /=, \=, ^=, &lt;&lt;=, &gt;&gt;= and
    ''' &amp;=. Codes 12 and 13 throw, and 14 clears the target. Any other code leaves obj1
    ''' unchanged. Because obj1 is ByRef, the result is written back to the caller's variable.
    ''' </summary>
    Public Sub SetOp_(ByVal kind As Integer, ByRef obj1 As Object, ByVal obj2 As Object)
        Select Case kind
            Case 3
                obj1 += obj2
            Case 4
                obj1 -= obj2
            Case 5
                obj1 *= obj2
            Case 6
                obj1 /= obj2
            Case 7
                obj1 \= obj2
            Case 8
                obj1 ^= obj2
            Case 9
                obj1 <<= obj2
            Case 10
                obj1 >>= obj2
            Case 11
                obj1 &= obj2
            Case 12
                Throw New NotImplementedException
            Case 13
                Throw New NotImplementedException
            Case 14
                obj1 = Nothing
        End Select
    End Sub

End Module
End Namespace
