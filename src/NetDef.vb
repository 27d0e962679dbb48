Imports System.Reflection

Namespace FendaLin.Basic

''' <summary>
''' Base of the COM-side objects (NetBox, NetType, NetUtil, NetFactory, ComCallback) that the Impl
''' side hands to the host and calls back, possibly across an application domain.
''' </summary>
Public MustInherit Class NetDef
    Inherits MarshalByRefObject
End Class

''' <summary>
''' The host's view of a NetBoxImpl. Nothing maps to Nothing both ways.
''' </summary>
Public Class NetBox
    Inherits NetDef
    Implements INetBox

    Private ReadOnly impl_ As NetBoxImpl

    Private Sub New(ByVal impl As NetBoxImpl)
        impl_ = impl
    End Sub

    Public Sub SetValue(ByVal Value As Object) Implements INetBox.SetValue
        impl_.SetValue(Value)
    End Sub

    Public Shared Function Impl(ByVal box As INetBox) As NetBoxImpl
        If box Is Nothing Then Return Nothing
        Return DirectCast(box, NetBox).impl_
    End Function

    Public Shared Function Wrap(ByVal impl As NetBoxImpl) As INetBox
        If impl Is Nothing Then Return Nothing
        Return New NetBox(impl)
    End Function

    Public Shared Function Wraps(ByVal impls() As NetBoxImpl) As INetBox()
        If impls Is Nothing Then Return Nothing
        Return Array.ConvertAll(impls, AddressOf Wrap)
    End Function

    Public Shared Function Impls(ByVal boxes() As INetBox) As NetBoxImpl()
        If boxes Is Nothing Then Return Nothing
        Return Array.ConvertAll(boxes, AddressOf Impl)
    End Function
End Class

''' <summary>
''' The host's view of a NetTypeImpl. Nothing maps to Nothing both ways.
''' </summary>
Public Class NetType
    Inherits NetDef
    Implements INetType

    Private ReadOnly impl_ As NetTypeImpl

    Private Sub New(ByVal impl As NetTypeImpl)
        impl_ = impl
    End Sub

    Public Shared Function Impl(ByVal type As INetType) As NetTypeImpl
        If type Is Nothing Then Return Nothing
        Return DirectCast(type, NetType).impl_
    End Function

    Public Shared Function Wrap(ByVal impl As NetTypeImpl) As INetType
        If impl Is Nothing Then Return Nothing
        Return New NetType(impl)
    End Function
End Class

''' <summary>
''' Created first by NetFactory and handed to its NetFactoryImpl; makes boxes for the host.
''' </summary>
Public Class NetUtil
    Inherits NetDef
    Implements INetUtil

    Friend FactoryImpl As NetFactoryImpl

    ''' <summary>
    ''' An empty box of this factory.
    ''' </summary>
    Public Function CreateBox() As INetBox Implements INetUtil.CreateBox
        Return NetBox.Wrap(FactoryImpl.CreateBoxImpl())
    End Function

    ''' <summary>
    ''' The text of a reference line: the full name for an assembly in the global assembly cache,
    ''' or when AppDir is Nothing; else its location, relative to AppDir when it lies under AppDir.
    ''' </summary>
    Public Shared Function AdjustedAssemblyName(ByVal assemb As Assembly, ByVal AppDir As String) As String
        If assemb.GlobalAssemblyCache OrElse AppDir Is Nothing Then Return assemb.FullName
        Dim location As String = assemb.Location
        Dim dir As String = AppDir
        If Not dir.EndsWith("\") AndAlso Not dir.EndsWith("/") Then dir &= IO.Path.DirectorySeparatorChar
        If dir.Length > 1 AndAlso String.Compare(Left(location, dir.Length), dir, True) = 0 Then Return Mid(location, dir.Length + 1)
        Return location
    End Function
End Class

End Namespace
