Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

Namespace FendaLin.Basic

''' <summary>
''' A host module used as a .NET interface: a transparent proxy of the interface whose calls invoke
''' the members of the same name on the host's module proxy.
''' </summary>
Friend NotInheritable Class ComProxy : Inherits RealProxy

    Private ReadOnly module_ As Object

    ''' <summary>
    ''' The caller releases proxy; the object taken from it holds a reference of its own.
    ''' </summary>
    Public Shared Function CreateProxy(ByVal factoryimpl As NetFactoryImpl, ByVal proxy As IntPtr, ByVal type As Type, ByVal vt As Integer) As Object
        Return New ComProxy(Marshal.GetObjectForIUnknown(proxy), type).GetTransparentProxy()
    End Function

    Private Sub New(ByVal [module] As Object, ByVal type As Type)
        MyBase.New(type)
        module_ = [module]
    End Sub

    ''' <summary>
    ''' Property accessors reach the module's property of that name; other calls its method.
    ''' </summary>
    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        Dim methodcall As IMethodCallMessage = DirectCast(msg, IMethodCallMessage)
        Dim method As MethodBase = methodcall.MethodBase
        Dim name As String = method.Name
        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
        If method.IsSpecialName AndAlso name.StartsWith("get_") Then
            flags = flags Or BindingFlags.GetProperty
            name = name.Substring(4)
        ElseIf method.IsSpecialName AndAlso name.StartsWith("set_") Then
            flags = flags Or BindingFlags.SetProperty
            name = name.Substring(4)
        Else
            flags = flags Or BindingFlags.InvokeMethod
        End If
        Dim args() As Object = methodcall.Args
        Try
            Dim result As Object = module_.GetType().InvokeMember(name, flags, Nothing, module_, args)
            Dim returntype As Type = DirectCast(method, MethodInfo).ReturnType
            If returntype IsNot GetType(Void) Then result = _DelegateWrapper.ConvertTo(result, returntype)
            Return New ReturnMessage(result, args, args.Length, methodcall.LogicalCallContext, methodcall)
        Catch ex As TargetInvocationException
            Return New ReturnMessage(ex.InnerException, methodcall)
        Catch ex As Exception
            Return New ReturnMessage(ex, methodcall)
        End Try
    End Function
End Class

End Namespace
