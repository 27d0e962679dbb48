' NetBoxImpl wraps one arbitrary .NET value in a MarshalByRefObject, so callers in another
' application domain hold a reference to the box rather than a copy of the value. Every member
' reads or replaces the single value_ field. Any result that is itself an object is wrapped again
' through factoryimpl_.CreateBoxImpl, so callers only ever see boxes. Operators arrive as numeric
' opnums and are dispatched to the matching Util helpers. Late-bound and event access first asks
' the factory whether the member is allowed. Elements taken from value-type arrays remember where
' they came from, so FixIndexedArray can write their changes back.
Imports NETCOMMANDLib
Imports System.Reflection
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Integration
Imports System.Windows
Imports System.Dynamic
Imports System.Linq.Expressions

Namespace FendaLin.Basic

''' <summary>
''' A boxed object.
''' </summary>
<Guid("22B1F177-D132-1110-B704-F635BBA6BFFF")>
Public Class NetBoxImpl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Stores the factory before the value, because later results are boxed through it. The value
    ''' is kept exactly as given; conversions such as Char to String happen only when GetValue reads
    ''' it.
    ''' </summary>
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal value As Object)
        factoryimpl_ = factoryimpl
        SetValue(value)
    End Sub

    ''' <summary>
    ''' With useInner True, the loop walks down to the innermost exception. For example, an outer
    ''' exception whose InnerException holds a second exception with no inner of its own leaves that
    ''' second exception in the box. A Nothing excep with useInner True fails with
    ''' NullReferenceException when InnerException is read.
    ''' </summary>
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal excep As Exception, ByVal useInner As Boolean)
        factoryimpl_ = factoryimpl
        If useInner Then
            While excep.InnerException IsNot Nothing
                excep = excep.InnerException
            End While
        End If
        SetValue(excep)
    End Sub

    ''' <summary>
    ''' Compares this object with another for equality.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Box-to-box comparison compares contents. Any other argument falls back to Object's
        ' reference equality, so a box never equals the raw value it holds.
        Dim boximpl = TryCast(obj, NetBoxImpl)
        If boximpl IsNot Nothing Then
            Return Equals(boximpl)
        Else
            Return MyBase.Equals(obj)
        End If
    End Function
    ''' <summary>
    ''' Two empty boxes are equal, and a Nothing argument counts as an empty box because Value
    ''' returns Nothing for it. Otherwise the wrapped type's own Equals decides, so two separate
    ''' boxes each holding Integer 5 are equal.
    ''' </summary>
    Public Overloads Function Equals(ByVal boximpl As NetBoxImpl) As Boolean
        If value_ Is Nothing Then Return Value(boximpl) Is Nothing
        Return value_.Equals(Value(boximpl))
    End Function
    ''' <summary>
    ''' Returns the hash code of this instance.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If value_ Is Nothing Then
            ' Empty boxes are all equal, so they share one hash code.
            Return 0
        Else
            ' Matches the Equals overload: equal wrapped values give equal hash codes.
            Return value_.GetHashCode()
        End If
    End Function
    ''' <summary>
    ''' Converts the value of this instance to its equivalent string representation.
    ''' </summary>
    Public Overrides Function ToString() As String
        If value_ Is Nothing Then
            ' Returns Nothing, not the text "Nothing"; ToString2 gives the text form instead.
            Return Nothing
        Else
            Return value_.ToString()
        End If
    End Function

    ''' <summary>
    ''' Returns the value of this boxed object.
    ''' </summary>
    Friend Shared Function Value(ByVal boximpl As NetBoxImpl) As Object
        ' Unwraps without the Char and IntPtr conversions that GetValue applies, and tolerates a
        ' Nothing box.
        If boximpl Is Nothing Then
            Return Nothing
        Else
            Return boximpl.GetValueRaw()
        End If
    End Function

    ''' <summary>
    ''' Returns an array of the values for the array of boxed objects.
    ''' </summary>
    Friend Shared Function Values(ByVal boximpls() As NetBoxImpl) As Object()
        ' Returns Nothing rather than an empty array for both a Nothing and a zero-length input,
        ' so callers must treat the two alike.
        If boximpls Is Nothing OrElse boximpls.Length = 0 Then
            Return Nothing
        End If
        Dim args() As Object = Nothing
        ' UBound keeps the lengths equal: 3 boxes give UBound 2, so args spans 0 to 2. A Nothing
        ' box in the input becomes a Nothing entry.
        ReDim args(UBound(boximpls))
        For i = 0 To UBound(boximpls)
            args(i) = Value(boximpls(i))
        Next
        Return args
    End Function

    ''' <summary>
    ''' Returns an array of the values for the array of boxed objects.
    ''' </summary>
    Friend Shared Function Values(ByVal boximpl As NetBoxImpl, ByVal boximpls As NetBoxImpl()) As Object()
        Dim args() As Object = Nothing
        ' The leading value always takes slot 0, and the rest shift up by one. With 2 extra boxes,
        ' ub is 1 and args spans 0 to 2. With boximpls Nothing, ub is -1 and args has exactly one
        ' element.
        Dim ub As Integer = If(boximpls Is Nothing, -1, UBound(boximpls))
        ReDim args(ub + 1)
        args(0) = Value(boximpl)
        For i = 0 To ub
            args(i + 1) = Value(boximpls(i))
        Next
        Return args
    End Function

    ''' <summary>
    ''' Gets the object you are wrapping.
    ''' </summary>
    Friend Function GetValue() As Object
        ' Normalizes the value for callers: a Char comes back as a one-character String, and
        ' IntPtr or UIntPtr comes back as an integer of the process pointer width.
        If value_ Is Nothing Then
            Return Nothing
        End If
        If GetTypeCode() = CharTypeCode_ Then
            Return CStr(value_)
        End If
        ' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one. For example, IntPtr 42 comes
        ' back as Integer 42 in the first case and as Long 42 in the second.
        If IntPtr.Size = 4 Then
            If TypeOf value_ Is IntPtr Then
                Return CType(value_, IntPtr).ToInt32()
            End If
            If TypeOf value_ Is UIntPtr Then
                Return CType(value_, UIntPtr).ToUInt32()
            End If
        Else
            If TypeOf value_ Is IntPtr Then
                Return CType(value_, IntPtr).ToInt64()
            End If
            If TypeOf value_ Is UIntPtr Then
                Return CType(value_, UIntPtr).ToUInt64()
            End If
        End If
        Return value_
    End Function

    Friend Function GetValueRaw() As Object
        Return value_
    End Function

    ''' <summary>
    ''' Joins messages from outer to inner. An outer message A with an inner message B gives "A //
    ''' Inner Exception: B". Values that are not exceptions give Nothing.
    ''' </summary>
    Friend Function GetExceptionDesc() As String
        Dim excep As Exception = TryCast(value_, Exception)
        If excep Is Nothing Then Return Nothing
        Dim desc = excep.Message
        While excep.InnerException IsNot Nothing
            excep = excep.InnerException
            desc += " // Inner Exception: " + excep.Message
        End While
        ' Turns each CRLF pair into a space so the description stays on one line. A lone LF is
        ' left in place.
        desc = desc.Replace(vbCrLf, " ")
        Return desc
    End Function

    ''' <summary>
    ''' Does not clear indexedarray_ or indexes_, so an element box keeps its write-back target
    ''' after the value is replaced.
    ''' </summary>
    Friend Sub SetValue(ByVal value As Object)
        value_ = value
    End Sub

    Public Function IsArray() As Boolean
        ' The Information helpers apply Visual Basic's own rules for arrays, errors, Nothing and
        ' reference types.
        Return Information.IsArray(value_)
    End Function
    Public Function IsComObject() As Boolean
        ' An empty box is never reported as a COM object.
        Return value_ IsNot Nothing AndAlso value_.GetType().IsCOMObject
    End Function
    Public Function IsError() As Boolean
        Return Information.IsError(value_)
    End Function
    Public Function IsMissing() As Boolean
        ' Compares by reference against the single Missing.Value instance.
        Return value_ Is System.Reflection.Missing.Value
    End Function
    Public Function IsNothing() As Boolean
        Return Information.IsNothing(value_)
    End Function
    Public Function IsReference() As Boolean
        Return Information.IsReference(value_)
    End Function
    ''' <summary>
    ''' Determines if this boxed object is a string.
    ''' </summary>
    Public Function IsString() As Boolean
        Return value_ IsNot Nothing AndAlso TypeOf value_ Is String
    End Function

    Public Function GetLbound(ByVal i As Short) As Integer
        ' The argument i is a zero-based dimension, but LBound and UBound take a one-based rank,
        ' so i = 0 asks about the first dimension. AsArray fails when the value cannot be treated
        ' as an array.
        Return LBound(AsArray(), i + 1)
    End Function
    Public Function GetUbound(ByVal i As Short) As Integer
        Return UBound(AsArray(), i + 1)
    End Function

    ''' <summary>
    ''' The opnum is matched against NetMonadicOp members. Each case computes a new value from
    ''' value_ and leaves the box unchanged, and conversion errors from the operation propagate to
    ''' the caller.
    ''' </summary>
    Public Function ExecMonadicOp(ByVal Opnum As Short) As NetBoxImpl
        Dim result As Object = Nothing
        Select Case Opnum
            Case NetMonadicOp.Abs
                result = Util.Abs_(value_)
            Case NetMonadicOp.Asc
                result = Util.Asc_(value_)
            Case NetMonadicOp.AscW
                result = Util.AscW_(value_)
            Case NetMonadicOp.Atan
                result = Util.Atan_(value_)
            Case NetMonadicOp.CBool
                ' The conversion keywords use Visual Basic's late-bound rules on Object. For
                ' example, CInt of 2.5 gives 2 because halves round to even, and CInt of "abc"
                ' raises InvalidCastException.
                result = CBool(value_)
            Case NetMonadicOp.CByte
                result = CByte(value_)
            Case NetMonadicOp.Chr
                result = Util.Chr_(value_)
            Case NetMonadicOp.ChrW
                result = Util.ChrW_(value_)
            Case NetMonadicOp.Cos
                result = Util.Cos_(value_)
            Case NetMonadicOp.CSByte
                result = CSByte(value_)
            Case NetMonadicOp.CShort
                result = CShort(value_)
            Case NetMonadicOp.CUShort
                result = CUShort(value_)
            Case NetMonadicOp.CInt
                result = CInt(value_)
            Case NetMonadicOp.CUInt
                result = CUInt(value_)
            Case NetMonadicOp.CLng
                result = CLng(value_)
            Case NetMonadicOp.CULng
                result = CULng(value_)
            Case NetMonadicOp.CSng
                result = CSng(value_)
            Case NetMonadicOp.CDbl
                result = CDbl(value_)
            Case NetMonadicOp.CDat
                result = CDate(value_)
            Case NetMonadicOp.CDec
                result = CDec(value_)
            Case NetMonadicOp.CChar
                result = CChar(value_)
            Case NetMonadicOp.CStr
                result = CStr(value_)
            Case NetMonadicOp.Exp
                result = Util.Exp_(value_)
            Case NetMonadicOp.Fix
                ' Fix and Int differ on negatives: Fix(-2.5) is -2, while Int(-2.5) is -3.
                result = Fix(value_)
            Case NetMonadicOp.Hex
                result = Hex(value_)
            Case NetMonadicOp.Int
                result = Int(value_)
            Case NetMonadicOp.IsArray
                result = Information.IsArray(value_)
            Case NetMonadicOp.IsDate
                result = IsDate(value_)
            Case NetMonadicOp.IsDBNull
                result = IsDBNull(value_)
            Case NetMonadicOp.IsError
                result = Information.IsError(value_)
            Case NetMonadicOp.IsNothing
                result = Information.IsNothing(value_)
            Case NetMonadicOp.IsNumeric
                result = Information.IsNumeric(value_)
            Case NetMonadicOp.IsReference
                result = Information.IsReference(value_)
            Case NetMonadicOp.LCase
                result = Util.LCase_(value_)
            Case NetMonadicOp.Len
                result = Len(value_)
            Case NetMonadicOp.Log
                result = Util.Log_(value_)
            Case NetMonadicOp.LTrim
                result = Util.LTrim_(value_)
            Case NetMonadicOp.Neg
                result = Util.Neg_(value_)
            Case NetMonadicOp.Not
                result = Util.Not_(value_)
            Case NetMonadicOp.Oct
                result = Oct(value_)
            Case NetMonadicOp.Pos
                result = Util.Pos_(value_)
            Case NetMonadicOp.RTrim
                result = Util.RTrim_(value_)
            Case NetMonadicOp.Sgn
                result = Util.Sgn_(value_)
            Case NetMonadicOp.Sin
                result = Util.Sin_(value_)
            Case NetMonadicOp.Space
                result = Util.Space_(value_)
            Case NetMonadicOp.Sqrt
                result = Util.Sqrt_(value_)
            Case NetMonadicOp.Str
                result = Str(value_)
            Case NetMonadicOp.StrReverse
                result = Util.StrReverse_(value_)
            Case NetMonadicOp.SystemTypeName
                result = Util.SystemTypeName_(value_)
            Case NetMonadicOp.Tan
                result = Util.Tan_(value_)
            Case NetMonadicOp.Trim
                result = Util.Trim_(value_)
            Case NetMonadicOp.TypeName
                result = TypeName(value_)
            Case NetMonadicOp.UCase
                result = Util.UCase_(value_)
            Case NetMonadicOp.Val
                result = Val(value_)
            Case NetMonadicOp.VarType
                result = VarType(value_)
            Case NetMonadicOp.VBTypeName
                result = Util.VBTypeName_(value_)
            Case Else
                ' An opnum outside the list fails here, before any box is created.
                Throw New InvalidOperationException("Unknown monadic opnum.")
        End Select
        ' Every result, Booleans and Nothing included, goes back to the caller as a new box.
        Return factoryimpl_.CreateBoxImpl(result)
    End Function

    ''' <summary>
    ''' This box is the left operand and the argument is the right one. A Nothing argument box acts
    ''' as a Nothing operand. Neither box changes; the result is a new box.
    ''' </summary>
    Public Function ExecDyadicOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl) As NetBoxImpl
        Dim rhs As Object = Value(boximpl)
        Dim result As Object = Nothing
        Select Case Opnum
            Case NetDyadicOp.Pow
                result = Util.Pow_(value_, rhs)
            Case NetDyadicOp.Mul
                result = Util.Mul_(value_, rhs)
            Case NetDyadicOp.Div
                result = Util.Div_(value_, rhs)
            Case NetDyadicOp.IDv
                result = Util.IDv_(value_, rhs)
            Case NetDyadicOp.Mod
                result = Util.Mod_(value_, rhs)
            Case NetDyadicOp.Add
                result = Util.Add_(value_, rhs)
            Case NetDyadicOp.Sub
                result = Util.Sub_(value_, rhs)
            Case NetDyadicOp.Shl
                result = Util.Shl_(value_, rhs)
            Case NetDyadicOp.Shr
                result = Util.Shr_(value_, rhs)
            Case NetDyadicOp.Lt
                result = Util.LT_(value_, rhs)
            Case NetDyadicOp.Le
                result = Util.LE_(value_, rhs)
            Case NetDyadicOp.Gt
                result = Util.GT_(value_, rhs)
            Case NetDyadicOp.Ge
                result = Util.GE_(value_, rhs)
            Case NetDyadicOp.Eq
                result = Util.EQ_(value_, rhs)
            Case NetDyadicOp.Ne
                result = Util.NE_(value_, rhs)
            Case NetDyadicOp.And
                result = Util.And_(value_, rhs)
            Case NetDyadicOp.AndAlso
                result = Util.AndAlso_(value_, rhs)
            Case NetDyadicOp.Or
                result = Util.Or_(value_, rhs)
            Case NetDyadicOp.OrElse
                result = Util.OrElse_(value_, rhs)
            Case NetDyadicOp.Xor
                result = Util.Xor_(value_, rhs)
            Case NetDyadicOp.Cat
                result = Util.Cat_(value_, rhs)
            Case NetDyadicOp.Is
                result = Util.Is_(value_, rhs)
            Case NetDyadicOp.IsNot
                result = Util.IsNot_(value_, rhs)
            Case NetDyadicOp.Like
                result = Util.Like_(value_, rhs)
            Case Else
                Throw New InvalidOperationException("Unknown dyadic opnum.")
        End Select
        Return factoryimpl_.CreateBoxImpl(result)
    End Function

    ''' <summary>
    ''' Accepts only the comparison and logical subset of NetDyadicOp. Opnums such as Add, which
    ''' ExecDyadicOp accepts, fall to Case Else and throw here.
    ''' </summary>
    Public Function ExecBooleanOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl) As Boolean
        Dim rhs As Object = Value(boximpl)
        Dim result As Boolean = False
        Select Case Opnum
            Case NetDyadicOp.Lt
                result = Util.LT_(value_, rhs)
            Case NetDyadicOp.Le
                result = Util.LE_(value_, rhs)
            Case NetDyadicOp.Gt
                result = Util.GT_(value_, rhs)
            Case NetDyadicOp.Ge
                result = Util.GE_(value_, rhs)
            Case NetDyadicOp.Eq
                result = Util.EQ_(value_, rhs)
            Case NetDyadicOp.Ne
                result = Util.NE_(value_, rhs)
            Case NetDyadicOp.AndAlso
                result = Util.AndAlso_(value_, rhs)
            Case NetDyadicOp.OrElse
                result = Util.OrElse_(value_, rhs)
            Case NetDyadicOp.Is
                result = Util.Is_(value_, rhs)
            Case NetDyadicOp.IsNot
                result = Util.IsNot_(value_, rhs)
            Case NetDyadicOp.Like
                result = Util.Like_(value_, rhs)
            Case Else
                Throw New InvalidOperationException("Unknown boolean opnum.")
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Replaces value_ in place, in the manner of a compound assignment, and the argument box is
    ''' left as it is. FixIndexedArray is not called here, so an element box taken by GetIndexed2
    ''' changes only its own value until FixIndexedArray runs.
    ''' </summary>
    Public Sub ExecAssignOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl)
        Dim rhs As Object = Value(boximpl)
        Select Case Opnum
            Case NetAssignOp.Add
                value_ = Util.Add_(value_, rhs)
            Case NetAssignOp.Sub
                value_ = Util.Sub_(value_, rhs)
            Case NetAssignOp.Mul
                value_ = Util.Mul_(value_, rhs)
            Case NetAssignOp.Div
                value_ = Util.Div_(value_, rhs)
            Case NetAssignOp.IDv
                value_ = Util.IDv_(value_, rhs)
            Case NetAssignOp.Pow
                value_ = Util.Pow_(value_, rhs)
            Case NetAssignOp.Shl
                value_ = Util.Shl_(value_, rhs)
            Case NetAssignOp.Shr
                value_ = Util.Shr_(value_, rhs)
            Case NetAssignOp.Cat
                value_ = Util.Cat_(value_, rhs)
            Case Else
                Throw New InvalidOperationException("Unknown assign opnum.")
        End Select
    End Sub

    ''' <summary>
    ''' Produces display text: an empty box gives the literal "Nothing", and a COM object is shown
    ''' by its Visual Basic TypeName rather than by ToString.
    ''' </summary>
    Public Function ToString2() As String
        If value_ Is Nothing Then Return "Nothing"
        If IsComObject() Then Return TypeName(value_)
        Return ToString()
    End Function

    Public Sub Dispose()
        ' A value that is not IDisposable raises InvalidCastException, and an empty box raises
        ' NullReferenceException. value_ is not cleared afterwards.
        CType(value_, IDisposable).Dispose()
    End Sub

    ''' <summary>
    ''' Returns the name of the type of the object you are wrapping.
    ''' </summary>
    ''' <param name="Raw"> If True, the name uses standard .NET Framework naming. If False, it uses Visual Basic naming.</param>
    Public Function GetTypeName(ByVal Raw As Boolean) As String
        ' For an Integer value, Raw True gives "System.Int32" and Raw False gives "Integer". An
        ' empty box gives "Nothing" either way.
        If value_ Is Nothing Then Return "Nothing"
        If Not Raw Then Return TypeName(value_)
        Return value_.GetType().FullName
    End Function

    Public Function GetIndexed(ByVal indexes() As Integer) As NetBoxImpl
        ' The number of indexes must equal the array rank. A value-type element is read out of the
        ' array, so later changes to the returned box do not reach the array; GetIndexed2 adds the
        ' write-back.
        Return factoryimpl_.CreateBoxImpl(AsArray().GetValue(indexes))
    End Function

    Public Sub SetIndexed(ByVal indexes() As Integer, ByVal boximpl As NetBoxImpl)
        ' Stores the unwrapped value, so a Nothing box stores Nothing at that position.
        AsArray().SetValue(NetBoxImpl.Value(boximpl), indexes)
    End Sub

    Public Function GetRank() As Integer
        Return AsArray().Rank
    End Function

    Public Function GetEnumerator() As NetBoxImpl
        ' COM objects get Nothing instead of an enumerator box. Other values that are not
        ' IEnumerable raise InvalidCastException. The returned box is then driven with
        ' EnumeratorMoveNext, EnumeratorCurrent and EnumeratorReset.
        If IsComObject() Then Return Nothing
        Dim enumerable = CType(value_, System.Collections.IEnumerable)
        Return factoryimpl_.CreateBoxImpl(enumerable.GetEnumerator())
    End Function
    Public Sub EnumeratorReset()
        CType(value_, System.Collections.IEnumerator).Reset()
    End Sub
    Public Function EnumeratorMoveNext() As Boolean
        ' These methods expect this box to hold the enumerator returned by GetEnumerator. Under
        ' the IEnumerator contract, MoveNext must return True before Current is read.
        Return CType(value_, System.Collections.IEnumerator).MoveNext()
    End Function
    Public Function EnumeratorCurrent() As NetBoxImpl
        Dim enumerator = CType(value_, System.Collections.IEnumerator)
        Return factoryimpl_.CreateBoxImpl(enumerator.Current)
    End Function

    Public Function Copy() As NetBoxImpl
        ' Creates a separate box from the current value through the factory. ExecAssignOp on
        ' either box afterwards replaces only that box's value_.
        Return factoryimpl_.CreateBoxImpl(value_)
    End Function

    Public Sub AddRemoveHandler(ByVal EventInfoBoxImpl As NetBoxImpl, ByVal NetDelegateBoxImpl As NetBoxImpl, ByVal Add As Boolean)
        ' This box holds the event source object. The arguments hold the EventInfo from
        ' GetEventInfo and the wrapper from ManageNetDelegates. Add chooses between attaching and
        ' detaching.
        Dim ndel = CType(Value(NetDelegateBoxImpl), _DelegateWrapper)
        Dim eventInfo = CType(Value(EventInfoBoxImpl), System.Reflection.EventInfo)
        ndel.AddRemoveHandler(eventInfo, value_, Add)
    End Sub

    ''' <summary>
    ''' Returns a boxed NetTypeImpl for this value.
    ''' </summary>
    Public Function GetNetTypeImpl() As NetTypeImpl
        If value_ Is Nothing Then Return Nothing
        ' Looks up the runtime type of the value, not a declared type, and returns Nothing for an
        ' empty box.
        Return factoryimpl_.GetNetTypeImpl(value_.GetType())
    End Function

    ''' <summary>
    ''' Retrieves the event info for EventName from this value.
    ''' </summary>
    Public Function GetEventInfo(ByVal EventName As String) As NetBoxImpl
        ' An empty box raises NullReferenceException here.
        Dim vtype = value_.GetType()
        ' The lookup ignores case and includes public instance events inherited from base types.
        Dim bindingFlags = Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.FlattenHierarchy
        Dim eventInfo = vtype.GetEvent(EventName, bindingFlags)
        ' When no event is found, the method returns a box holding Nothing rather than an error.
        ' An event that is found but not allowed by the factory throws instead.
        If eventInfo IsNot Nothing AndAlso Not factoryimpl_.IsMemberAllowed(vtype, eventInfo) Then
            Throw New Exception("Event not allowed")
        End If
        Return factoryimpl_.CreateBoxImpl(eventInfo)
    End Function

    Public Sub ReleaseNetDelegates()
        ' This box must hold the dictionary box created by ManageNetDelegates.
        Dim dict As Dictionary(Of _DelegateTarget, _DelegateWrapper) = CType(value_, Dictionary(Of _DelegateTarget, _DelegateWrapper))
        ' The box drops the dictionary before the wrappers are disconnected, so it no longer
        ' refers to the dictionary even if a Disconnect call throws partway through the loop.
        value_ = Nothing ' Release this dictionary.
        For Each ndel In dict.Values
            ndel.Disconnect()
        Next
    End Sub

    Public Function CallMain(ByVal DllName As INetDllName, ByVal Command As String) As String
        ' The value must be a System.Reflection.Assembly, otherwise the cast throws.
        Return _DynamicDllManager.CallMain(DllName, Command, CType(value_, System.Reflection.Assembly))
    End Function

    Public Sub ThrowException()
        ' The stored exception object is thrown again, so its stack trace is replaced by this
        ' throw site.
        Throw CType(value_, Exception)
    End Sub

    Public Function ManageNetDelegates(ByRef boximpl As NetBoxImpl, ByVal ComDelegate As IntPtr, ByVal EventBoxImpl As NetBoxImpl) As NetBoxImpl
        ' This box must hold the EventInfo from GetEventInfo.
        Dim eventInfo = CType(value_, System.Reflection.EventInfo)
        Dim handlerType = eventInfo.EventHandlerType
        Dim dict As Dictionary(Of _DelegateTarget, _DelegateWrapper) = Nothing
        ' boximpl is passed ByRef. On the first call, pass Nothing and keep the new dictionary box
        ' that comes back. Passing that box on later calls lets wrappers be reused, and
        ' ReleaseNetDelegates on it disconnects them all.
        If boximpl Is Nothing Then
            dict = New Dictionary(Of _DelegateTarget, _DelegateWrapper)()
            boximpl = factoryimpl_.CreateBoxImpl(dict)
        Else
            dict = CType(Value(boximpl), Dictionary(Of _DelegateTarget, _DelegateWrapper))
        End If

        ' Wrappers are keyed by the handler type together with the COM delegate pointer. When
        ' TryGetValue finds an equal key, the existing wrapper is returned and no second wrapper
        ' is made.
        Dim targ As New _DelegateTarget(handlerType, ComDelegate)
        Dim ndel As _DelegateWrapper = Nothing
        If Not dict.TryGetValue(targ, ndel) Then
            Dim netEvent As Object = Value(EventBoxImpl)
            ndel = New _DelegateWrapper(factoryimpl_, targ, netEvent)
            dict.Add(targ, ndel)
        End If
        ' The returned box holds the wrapper to pass to AddRemoveHandler.
        Return factoryimpl_.CreateBoxImpl(ndel)
    End Function

    ''' <summary>
    ''' Returns the value as a net type.
    ''' </summary>
    Public Function AsNetType() As NetTypeImpl
        ' The value must be a System.Type, otherwise the cast throws.
        Dim type = CType(value_, System.Type)
        Return factoryimpl_.FindOrCreateNetTypeImpl(type, Nothing)
    End Function

    Public Function GetIndexed2(ByVal indexes() As Integer) As NetBoxImpl
        Dim boximpl = GetIndexed(indexes)
        ' Only elements of value-type arrays record their source, because reference-type elements
        ' are the same object in the box and in the array. For example, with an Integer array {1,
        ' 2}, the element box for index 1 holds 2. ExecAssignOp Add with 5 makes the box hold 7,
        ' and the array keeps 2 until FixIndexedArray stores 7 back.
        If boximpl IsNot Nothing AndAlso
               value_.GetType().GetElementType().IsValueType Then
            boximpl.indexedarray_ = Me.AsArray()
            ' The indexes array is stored by reference, so if the caller changes its contents
            ' later, the write-back goes to a different position.
            boximpl.indexes_ = indexes
        End If
        Return boximpl
    End Function

    Public Function IsDynamic() As Boolean
        Return value_ IsNot Nothing AndAlso TypeOf value_ Is IDynamicMetaObjectProvider
    End Function

    Public Function GetDynamic() As NetBoxImpl
        ' An empty box gives Nothing rather than a box holding Nothing.
        If value_ Is Nothing Then Return Nothing
        Dim obj As Object = Nothing
        ' Values that expose string-keyed dictionaries, such as ExpandoObject, get a
        ' _DynamicStructure around the dictionary. Every other value goes through the factory's
        ' WrapObject.
        Dim dict = TryCast(value_, IDictionary(Of String, Object))
        If dict IsNot Nothing Then
            obj = New _DynamicStructure(factoryimpl_, dict)
        Else
            obj = factoryimpl_.WrapObject(value_)
        End If
        Return factoryimpl_.CreateBoxImpl(obj)
    End Function

    Public Function GetDynamicField(ByVal FieldName As String) As NetBoxImpl
        ' The permission check uses the runtime type and the member name before any late-bound
        ' call. A refused call raises a plain Exception, and an empty box fails with
        ' NullReferenceException.
        If Not factoryimpl_.IsDynamicAllowed(value_.GetType(), FieldName) Then
            Throw New Exception("Dynamic method call not allowed.")
        End If
        Dim obj = CallByName(value_, FieldName, CallType.Get)
        Return factoryimpl_.CreateBoxImpl(obj)
    End Function

    Public Function GetDynamicIndexed(ByVal Index As Integer) As NetBoxImpl
        Dim obj As Object = Nothing
        Dim arr = TryCast(value_, System.Array)
        ' Arrays are read directly by index without the permission check. Other objects go through
        ' their default member, reached by the empty name, after the check.
        If arr IsNot Nothing Then
            obj = arr.GetValue(Index)
        Else
            If Not factoryimpl_.IsDynamicAllowed(value_.GetType(), "") Then
                Throw New Exception("Dynamic method call not allowed.")
            End If
            obj = CallByName(value_, "", CallType.Get, Index)
        End If
        Return factoryimpl_.CreateBoxImpl(obj)
    End Function

    Public Function GetDynamicLength() As Integer
        ' Returns -1 for an empty box, so callers can tell it apart from a zero-length value.
        If value_ Is Nothing Then Return -1
        Dim arr = TryCast(value_, System.Array)
        If arr IsNot Nothing Then
            ' Array.Length counts the elements of every dimension, so a 2 by 3 array gives 6.
            Return arr.Length
        End If
        If Not factoryimpl_.IsDynamicAllowed(value_.GetType(), "Length") Then
            Throw New Exception("Dynamic method call not allowed.")
        End If
        ' Reads a late-bound Length member, then CInt converts the result to Integer.
        Return CInt(CallByName(value_, "Length", CallType.Get))
    End Function

    Public Function GetDynamicNames() As String
        Dim ret As String = Nothing
        Dim dyna = TryCast(value_, IDynamicMetaObjectProvider)
        If dyna IsNot Nothing Then
            Dim expr As Linq.Expressions.Expression = Linq.Expressions.Expression.Parameter(GetType(Integer))
            Dim metaobj = dyna.GetMetaObject(expr)
            ' Names are joined with CRLF, and a trailing CRLF is added when there is at least one
            ' name, so members a and b give "a", CRLF, "b", CRLF. A dynamic object with no names
            ' gives an empty string, while a value that is not dynamic gives Nothing.
            ret = String.Join(vbCrLf, metaobj.GetDynamicMemberNames())
            If Not String.IsNullOrEmpty(ret) Then ret += vbCrLf
        End If
        Return ret
    End Function

    Public Sub SetDynamicField(ByVal FieldName As String, ByVal boximpl As NetBoxImpl)
        If Not factoryimpl_.IsDynamicAllowed(value_.GetType(), FieldName) Then
            Throw New Exception("Dynamic method call not allowed.")
        End If
        ' The right-hand box is unwrapped first, so a Nothing box assigns Nothing.
        CallByName(value_, FieldName, CallType.Set, Value(boximpl))
    End Sub

    Public Function GetElementNetTypeImpl() As NetTypeImpl
        If value_ Is Nothing Then Return Nothing
        ' For a type that is not an array, GetElementType gives Nothing, and that Nothing is what
        ' the factory receives.
        Return factoryimpl_.GetNetTypeImpl(value_.GetType().GetElementType())
    End Function

    Public Function AsArrayImpl() As NetBoxImpl
        Return factoryimpl_.CreateBoxImpl(AsArray())
    End Function

    ''' <summary>
    ''' Writes the value back into the array it was taken from, so that changes to a value type element are kept.
    ''' </summary>
    Friend Sub FixIndexedArray()
        ' Does nothing for boxes that did not come from GetIndexed2 on a value-type array.
        If indexedarray_ IsNot Nothing Then
            indexedarray_.SetValue(value_, indexes_)
        End If
    End Sub

    ''' <summary>
    ''' Returns the value as an array.
    ''' </summary>
    Public Function AsArray() As System.Array
        ' A real array is returned directly. Other values go through Convert.ChangeType, which
        ' gives Nothing for an empty box and throws InvalidCastException for a non-array value
        ' that does not implement IConvertible.
        Dim array_ As System.Array = TryCast(value_, System.Array)
        If array_ IsNot Nothing Then Return array_
        Return CType(Convert.ChangeType(value_, GetType(System.Array)), System.Array)
    End Function

    Public Function GetStringBuilderCapacity() As Integer
        ' Any value that is not a StringBuilder reports a capacity of 0.
        Dim sb = TryCast(value_, System.Text.StringBuilder)
        If sb IsNot Nothing Then
            Return sb.Capacity
        Else
            Return 0
        End If
    End Function
    Public Sub SetStringBuilderValue(ByVal Value As String)
        Dim sb = TryCast(value_, System.Text.StringBuilder)
        If sb IsNot Nothing Then
            ' The contents are replaced in place, so everything else holding the same
            ' StringBuilder sees the new text. Other values are silently left unchanged.
            sb.Clear()
            sb.Append(Value)
        End If
    End Sub

    Public Function Format(ByVal Style As String) As String
        ' Uses Visual Basic's Format rules; for example, 3.5 with "0.00" gives "3.50".
        Return Strings.Format(value_, Style)
    End Function

#Region "IConvertible"

    Public Function GetTypeCode() As System.TypeCode
        ' Returns Empty for an empty box. For an enum value, Type.GetTypeCode reports the code of
        ' the underlying integral type.
        If value_ Is Nothing Then Return TypeCode.Empty
        Return Type.GetTypeCode(value_.GetType())
    End Function
    Public Function ToBoolean(ByVal provider As System.IFormatProvider) As Boolean
        ' Each conversion below goes through Convert.ChangeType with the target TypeCode and the
        ' provider, then applies a Visual Basic conversion to the Object result. On an empty box
        ' these throw InvalidCastException, because Convert.ChangeType cannot turn Nothing into a
        ' value type.
        Return CBool(Convert.ChangeType(value_, BooleanTypeCode_, provider))
    End Function
    Public Function ToByte(ByVal provider As System.IFormatProvider) As Byte
        Return CByte(Convert.ChangeType(value_, ByteTypeCode_, provider))
    End Function
    Public Function ToChar(ByVal provider As System.IFormatProvider) As Char
        Return CChar(Convert.ChangeType(value_, CharTypeCode_, provider))
    End Function
    Public Function ToDateTime(ByVal provider As System.IFormatProvider) As Date
        Return CDate(Convert.ChangeType(value_, DateTypeCode_, provider))
    End Function
    Public Function ToDecimal(ByVal provider As System.IFormatProvider) As Decimal
        Return CDec(Convert.ChangeType(value_, DecimalTypeCode_, provider))
    End Function
    Public Function ToDouble(ByVal provider As System.IFormatProvider) As Double
        Return CDbl(Convert.ChangeType(value_, DoubleTypeCode_, provider))
    End Function
    Public Function ToInt16(ByVal provider As System.IFormatProvider) As Short
        Return CShort(Convert.ChangeType(value_, ShortTypeCode_, provider))
    End Function
    Public Function ToInt32(ByVal provider As System.IFormatProvider) As Integer
        Return CInt(Convert.ChangeType(value_, IntegerTypeCode_, provider))
    End Function
    Public Function ToInt64(ByVal provider As System.IFormatProvider) As Long
        Return CLng(Convert.ChangeType(value_, LongTypeCode_, provider))
    End Function
    Public Function ToSByte(ByVal provider As System.IFormatProvider) As SByte
        Return CSByte(Convert.ChangeType(value_, SByteTypeCode_, provider))
    End Function
    Public Function ToSingle(ByVal provider As System.IFormatProvider) As Single
        Return CSng(Convert.ChangeType(value_, SingleTypeCode_, provider))
    End Function
    Public Function ToString1(ByVal provider As System.IFormatProvider) As String
        ' Unlike the value-type conversions, this returns Nothing for an empty box, because
        ' Convert.ChangeType passes Nothing through to String.
        Return CStr(Convert.ChangeType(value_, StringTypeCode_, provider))
    End Function
    Public Function ToType(ByVal conversionType As Type, ByVal provider As System.IFormatProvider) As Object
        Return Convert.ChangeType(value_, conversionType, provider)
    End Function
    Public Function ToUInt16(ByVal provider As System.IFormatProvider) As UShort
        Return CUShort(Convert.ChangeType(value_, UShortTypeCode_, provider))
    End Function
    Public Function ToUInt32(ByVal provider As System.IFormatProvider) As UInteger
        Return CUInt(Convert.ChangeType(value_, UIntegerTypeCode_, provider))
    End Function
    Public Function ToUInt64(ByVal provider As System.IFormatProvider) As ULong
        Return CULng(Convert.ChangeType(value_, ULongTypeCode_, provider))
    End Function

#End Region

    ''' <summary>
    ''' Returns true iff this type object is for a numeric value type.
    ''' </summary>
    Friend Shared Function IsNumeric(ByVal t As Type) As Boolean
        ' Boolean, Char, Date and String are not counted as numeric.
        Select Case Type.GetTypeCode(t)
            Case ByteTypeCode_, SByteTypeCode_, ShortTypeCode_, UShortTypeCode_,
                 IntegerTypeCode_, UIntegerTypeCode_, LongTypeCode_, ULongTypeCode_,
                 SingleTypeCode_, DoubleTypeCode_, DecimalTypeCode_
                Return True
            Case Else
                ' Nullable types report TypeCode Object, so they are unwrapped and checked again.
                ' For example, Nullable(Of Integer) reaches Integer and gives True.
                If Not NetTypeImpl.IsNullableType(t) Then Return False
                Return IsNumeric(NetTypeImpl.GetNullableUnderlyingType(t))
        End Select
    End Function

    ''' <summary>
    ''' Returns true iff this type object is for a char or string type.
    ''' </summary>
    Friend Shared Function IsString(ByVal t As Type) As Boolean
        ' Counts Char as a string type, matching GetValue's Char-to-String conversion. The
        ' instance IsString method, by contrast, returns False for a Char value.
        Select Case Type.GetTypeCode(t)
            Case CharTypeCode_, StringTypeCode_
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Creates every result box and answers the member, event and dynamic-call permission checks.
    ''' </summary>
    Private factoryimpl_ As NetFactoryImpl
    ''' <summary>
    ''' Nothing here means an empty box. Equals, GetHashCode and the Nothing checks throughout treat
    ''' it that way.
    ''' </summary>
    Private value_ As Object
    Private nullablenothing_ As Boolean
    ''' <summary>
    ''' Set only by GetIndexed2 on the element box it returns, and read back by FixIndexedArray.
    ''' </summary>
    Private indexedarray_ As System.Array
    Private indexes_() As Integer

    ''' <summary>
    ''' Computed once when the type is initialized. These serve as Select Case labels and as
    ''' Convert.ChangeType targets.
    ''' </summary>
    Private Shared BooleanTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Boolean))
    Private Shared ByteTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Byte))
    Private Shared SByteTypeCode_ As TypeCode = Type.GetTypeCode(GetType(SByte))
    Private Shared ShortTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Short))
    Private Shared UShortTypeCode_ As TypeCode = Type.GetTypeCode(GetType(UShort))
    Private Shared IntegerTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Integer))
    Private Shared UIntegerTypeCode_ As TypeCode = Type.GetTypeCode(GetType(UInteger))
    Private Shared LongTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Long))
    Private Shared ULongTypeCode_ As TypeCode = Type.GetTypeCode(GetType(ULong))
    Private Shared SingleTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Single))
    Private Shared DoubleTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Double))
    Private Shared DecimalTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Decimal))
    Private Shared DateTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Date))
    Private Shared CharTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Char))
    Private Shared StringTypeCode_ As TypeCode = Type.GetTypeCode(GetType(String))

End Class ' NetBoxImpl

End Namespace
