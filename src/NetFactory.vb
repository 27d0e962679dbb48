Namespace FendaLin.Basic

''' <summary>
''' The start of the bridge: the host creates it with its ICOMCallback. It creates and joins the
''' NetUtil, the NetFactoryImpl, its _AppDomain, the ComCallbackImpl and the ComCallback that
''' forwards to the host, and gives the host the NetFactoryImpl and the NetUtil.
''' </summary>
Public Class NetFactory
    Inherits NetDef

    Private ReadOnly netutil_ As NetUtil
    Private ReadOnly factoryimpl_ As NetFactoryImpl

    Public Sub New(ByVal comcallback As ICOMCallback)
        netutil_ = New NetUtil()
        factoryimpl_ = New NetFactoryImpl(netutil_)
        netutil_.FactoryImpl = factoryimpl_
        factoryimpl_.CreateAppDomain(Nothing)
        Dim callbackimpl As New ComCallbackImpl(factoryimpl_)
        callbackimpl.AttachCallback(New ComCallback(comcallback))
        factoryimpl_.AttachCallbackImpl(callbackimpl)
        _Debug.CallbackImpl = callbackimpl
    End Sub

    Public ReadOnly Property FactoryImpl() As NetFactoryImpl
        Get
            Return factoryimpl_
        End Get
    End Property

    Public ReadOnly Property NetUtil() As NetUtil
        Get
            Return netutil_
        End Get
    End Property

    ''' <summary>
    ''' Compiles a VB.NET macro project into its DLL; returns Nothing or the error string.
    ''' </summary>
    Public Function Compile(ByVal DllName As INetDllName, ByVal Sources() As String, ByVal FileNames() As String) As String
        Return _DynamicDllManager.Compile(Me, DllName, Sources, FileNames)
    End Function
End Class

End Namespace
