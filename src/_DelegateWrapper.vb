Imports System.Reflection
Imports System.Linq.Expressions

Namespace FendaLin.Basic

''' <summary>
''' A script procedure (the host's pointer) as the target of one .NET delegate type; a dictionary
''' key, equal when both the type and the pointer are equal.
''' </summary>
Friend NotInheritable Class _DelegateTarget
    Public ReadOnly HandlerType As Type
    Public ReadOnly ComDelegate As IntPtr

    Public Sub New(ByVal handlerType As Type, ByVal ComDelegate As IntPtr)
        Me.HandlerType = handlerType
        Me.ComDelegate = ComDelegate
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As _DelegateTarget = TryCast(obj, _DelegateTarget)
        Return other IsNot Nothing AndAlso other.HandlerType Is HandlerType AndAlso other.ComDelegate = ComDelegate
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HandlerType.GetHashCode() Xor ComDelegate.GetHashCode()
    End Function
End Class

''' <summary>
''' Makes a script procedure callable as a .NET delegate of the target's type. A call boxes the
''' arguments, runs the procedure through the host's ComDelegateInvoke, writes ByRef arguments
''' back and converts the result to the delegate's return type. An event handler's calls are
''' queued on the factory instead and run by FirePendingEvent.
''' </summary>
Friend NotInheritable Class _DelegateWrapper
    Private ReadOnly factoryimpl_ As NetFactoryImpl
    Private ReadOnly target_ As _DelegateTarget
    Private ReadOnly netevent_ As Object
    Private delegate_ As [Delegate]
    Private ReadOnly connections_ As New List(Of KeyValuePair(Of EventInfo, Object))

    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal target As _DelegateTarget, ByVal netEvent As Object)
        factoryimpl_ = factoryimpl
        target_ = target
        netevent_ = netEvent
    End Sub

    ''' <summary>
    ''' The delegate, built once: its parameters are packed into an Object array for Invoke, ByRef
    ''' parameters are assigned from that array afterwards, and Invoke's result is converted to
    ''' the return type.
    ''' </summary>
    Public Function GetDelegate() As [Delegate]
        If delegate_ IsNot Nothing Then Return delegate_
        Dim invokeinfo As MethodInfo = target_.HandlerType.GetMethod("Invoke")
        Dim params As ParameterExpression() = Array.ConvertAll(invokeinfo.GetParameters(), Function(p) Expression.Parameter(p.ParameterType, p.Name))
        Dim args As ParameterExpression = Expression.Variable(GetType(Object()), "args")
        Dim result As ParameterExpression = Expression.Variable(GetType(Object), "result")
        Dim body As New List(Of Expression)
        body.Add(Expression.Assign(args, Expression.NewArrayInit(GetType(Object), params.Select(Function(p) Expression.Convert(p, GetType(Object))))))
        body.Add(Expression.Assign(result, Expression.Call(Expression.Constant(Me), GetType(_DelegateWrapper).GetMethod("Invoke"), args)))
        For i As Integer = 0 To params.Length - 1
            If params(i).IsByRef Then
                body.Add(Expression.Assign(params(i), ConvertExpression(Expression.ArrayIndex(args, Expression.Constant(i)), params(i).Type)))
            End If
        Next
        If invokeinfo.ReturnType IsNot GetType(Void) Then body.Add(ConvertExpression(result, invokeinfo.ReturnType))
        delegate_ = Expression.Lambda(target_.HandlerType, Expression.Block(invokeinfo.ReturnType, {args, result}, body), params).Compile()
        Return delegate_
    End Function

    Private Shared Function ConvertExpression(ByVal value As Expression, ByVal type As Type) As Expression
        Return Expression.Convert(Expression.Call(GetType(_DelegateWrapper).GetMethod("ConvertTo"), value, Expression.Constant(type, GetType(Type))), type)
    End Function

    ''' <summary>
    ''' A script value as the type .NET asks for; Nothing gives the type's default.
    ''' </summary>
    Public Shared Function ConvertTo(ByVal value As Object, ByVal type As Type) As Object
        If value Is Nothing Then Return If(type.IsValueType, Activator.CreateInstance(type), Nothing)
        If type.IsInstanceOfType(value) Then Return value
        Return CompilerServices.Conversions.ChangeType(value, type)
    End Function

    ''' <summary>
    ''' Called by the delegate. An event handler's call is queued for FirePendingEvent on the
    ''' current thread.
    ''' </summary>
    Public Function Invoke(ByVal args() As Object) As Object
        If netevent_ IsNot Nothing Then
            factoryimpl_.EnqueueEvent(Threading.Thread.CurrentThread.ManagedThreadId, Me, args)
            Return Nothing
        End If
        Return InvokeImpl(args)
    End Function

    ''' <summary>
    ''' Runs the script procedure with args boxed; values the procedure writes back into its boxes
    ''' are copied into args.
    ''' </summary>
    Friend Function InvokeImpl(ByVal args() As Object) As Object
        Dim boximpls() As NetBoxImpl = Array.ConvertAll(args, Function(a) New NetBoxImpl(factoryimpl_, a))
        Dim ret As NetBoxImpl = factoryimpl_.GetCallbackImpl().ComDelegateInvoke(target_.ComDelegate, boximpls)
        For i As Integer = 0 To args.Length - 1
            args(i) = NetBoxImpl.Value(boximpls(i))
        Next
        Return NetBoxImpl.Value(ret)
    End Function

    ''' <summary>
    ''' Adds the delegate to, or removes it from, the event of target.
    ''' </summary>
    Public Sub AddRemoveHandler(ByVal eventInfo As EventInfo, ByVal target As Object, ByVal add As Boolean)
        Dim connection As New KeyValuePair(Of EventInfo, Object)(eventInfo, target)
        If add Then
            eventInfo.AddEventHandler(target, GetDelegate())
            connections_.Add(connection)
        Else
            eventInfo.RemoveEventHandler(target, GetDelegate())
            connections_.Remove(connection)
        End If
    End Sub

    ''' <summary>
    ''' Removes the delegate from every event it was added to.
    ''' </summary>
    Public Sub Disconnect()
        For Each connection In connections_
            connection.Key.RemoveEventHandler(connection.Value, GetDelegate())
        Next
        connections_.Clear()
    End Sub
End Class

End Namespace
