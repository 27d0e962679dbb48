' Stand-in for the host, the COM-hosted BASIC script engine, which can't be had here: its side of
' ICOMCallback, written from what the bridge asks of it. It answers from what it was given:
' registered types, procedures, modules, extensions and COM type names.

Imports System.IO
Imports System.Runtime.InteropServices
Imports FendaLin.Basic
Imports NETCOMMANDLib

Namespace Host

    Public Class HostCallback
        Implements ICOMCallback

        Private ReadOnly output_ As TextWriter
        Private ReadOnly types_ As New Dictionary(Of String, INetType)
        Private ReadOnly proxytypes_ As New Dictionary(Of String, INetType)
        Private ReadOnly procedures_ As New Dictionary(Of IntPtr, Func(Of Object(), Object))
        Private ReadOnly modules_ As New List(Of Object)
        Private ReadOnly extensions_ As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly comtypes_ As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private delegates_ As NetBoxImpl

        ''' <summary>Boxes results; set once the NetFactory exists.</summary>
        Public NetUtil As INetUtil

        Public Sub New(ByVal output As TextWriter)
            output_ = output
        End Sub

        ''' <summary>The host's NetTypes are found by their lookup name.</summary>
        Public Sub RegisterType(ByVal typeimpl As NetTypeImpl)
            types_(typeimpl.LookupName()) = NetType.Wrap(typeimpl)
        End Sub

        Public Sub RegisterProxyType(ByVal lookupname As String, ByVal typeimpl As NetTypeImpl)
            proxytypes_(lookupname) = NetType.Wrap(typeimpl)
        End Sub

        ''' <summary>
        ''' A script procedure, called through the pointer it is registered under: the IDispatch of
        ''' its ScriptProcedure object, which the bridge gets again from the object the script hands on.
        ''' The host keeps that reference.
        ''' </summary>
        Public Function RegisterProcedure(ByVal procedure As Func(Of Object(), Object)) As IntPtr
            Dim pointer As IntPtr = Marshal.GetIDispatchForObject(New ScriptProcedure(procedure))
            procedures_.Add(pointer, procedure)
            Return pointer
        End Function

        ''' <summary>A module object, which serves as its own module proxy.</summary>
        Public Sub RegisterModule(ByVal [module] As Object)
            modules_.Add([module])
        End Sub

        ''' <summary>A value handed to compiled macros by GetExtension and ModuleInstance.</summary>
        Public Sub RegisterExtension(ByVal name As String, ByVal value As Object)
            extensions_(name) = value
        End Sub

        Public Sub RegisterComType(ByVal name As String)
            comtypes_.Add(name)
        End Sub

        Public Function ComDelegateInvoke(ByVal ComDelegate As IntPtr, ByRef Args() As INetBox) As INetBox Implements ICOMCallback.ComDelegateInvoke
            Dim procedure As Func(Of Object(), Object) = Nothing
            If Not procedures_.TryGetValue(ComDelegate, procedure) Then Throw New ArgumentException("No procedure at this pointer.")
            Dim values() As Object = If(Args Is Nothing, New Object() {}, Array.ConvertAll(Args, Function(box) If(box Is Nothing, Nothing, NetBox.Impl(box).GetValueRaw())))
            Dim result As Object = procedure(values)
            For i As Integer = 0 To values.Length - 1
                If Args(i) IsNot Nothing Then Args(i).SetValue(values(i))
            Next
            Dim ret As INetBox = NetUtil.CreateBox()
            ret.SetValue(result)
            Return ret
        End Function

        Public Function FindNetType(ByVal LookupName As String) As INetType Implements ICOMCallback.FindNetType
            Dim found As INetType = Nothing
            types_.TryGetValue(LookupName, found)
            Return found
        End Function

        Public Function FindProxyNetType(ByVal LookupName As String) As INetType Implements ICOMCallback.FindProxyNetType
            Dim found As INetType = Nothing
            proxytypes_.TryGetValue(LookupName, found)
            Return found
        End Function

        Public Sub DebugClear() Implements ICOMCallback.DebugClear
            output_.WriteLine("[clear]")
        End Sub

        Public Sub DebugPrint(ByVal Text As String) Implements ICOMCallback.DebugPrint
            output_.Write(Text)
        End Sub

        Public Sub DebugPrintLine() Implements ICOMCallback.DebugPrintLine
            output_.WriteLine()
        End Sub

        Public Function GetExtension(ByVal Project As String, ByVal CompileId As String, ByVal Name As String) As Object Implements ICOMCallback.GetExtension
            Dim value As Object = Nothing
            extensions_.TryGetValue(Name, value)
            Return value
        End Function

        Public Function ModuleInstance(ByVal Project As String, ByVal CompileId As String, ByVal Name As String, ByVal CreateNew As Boolean) As Object Implements ICOMCallback.ModuleInstance
            Return GetExtension(Project, CompileId, Name)
        End Function

        Public Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal NetType As INetType) As Object Implements ICOMCallback.CreateNetDelegate
            Return FendaLin.Basic.NetBox.Wrap(FendaLin.Basic.NetType.Impl(NetType).ManageNetDelegates(delegates_, ComDelegate, Nothing))
        End Function

        Public Function ConvertableTo(ByVal TypeInfoFrom As IntPtr, ByVal TypeInfoTo As IntPtr) As Boolean Implements ICOMCallback.ConvertableTo
            ' The host holds no type infos.
            Return False
        End Function

        Public Function GetModuleProxy(ByVal Obj As IntPtr, ByVal VT As Integer) As IntPtr Implements ICOMCallback.GetModuleProxy
            Dim [module] As Object = Marshal.GetObjectForIUnknown(Obj)
            If Not modules_.Contains([module]) Then Return IntPtr.Zero
            Return Marshal.GetIUnknownForObject([module])
        End Function

        Public Function IsMacroObject(ByVal Obj As IntPtr) As Boolean Implements ICOMCallback.IsMacroObject
            Return modules_.Contains(Marshal.GetObjectForIUnknown(Obj))
        End Function

        Public Function GetVTName(ByVal VT As Integer) As String Implements ICOMCallback.GetVTName
            Select Case VT
                Case &H100000 : Return "Boolean"
                Case &H100003 : Return "Byte"
                Case &H100002 : Return "SByte"
                Case &H100004 : Return "Short"
                Case &H100005 : Return "UShort"
                Case &H100008 : Return "Integer"
                Case &H100009 : Return "UInteger"
                Case &H100010 : Return "Long"
                Case &H100011 : Return "ULong"
                Case &H100020 : Return "Single"
                Case &H100040 : Return "Double"
                Case &H100200 : Return "Decimal"
                Case &H100100 : Return "Date"
                Case &H4200001 : Return "Char"
                Case &H200000 : Return "String"
                Case &HBB00000 : Return "Object"
            End Select
            Return ""
        End Function

        Public Function IsComType(ByVal Name As String) As Boolean Implements ICOMCallback.IsComType
            Return comtypes_.Contains(Name)
        End Function
    End Class

    ''' <summary>
    ''' A script procedure as the script hands it to .NET: a COM object of the host (Mono gives an
    ''' IDispatch only for public COM-visible classes).
    ''' </summary>
    <ComVisible(True)>
    Public Class ScriptProcedure
        Public ReadOnly Procedure As Func(Of Object(), Object)

        Public Sub New(ByVal procedure As Func(Of Object(), Object))
            Me.Procedure = procedure
        End Sub
    End Class

    ''' <summary>The names of one compiled VB.NET macro project, as the host keeps them.</summary>
    Public Class HostDllName
        Implements INetDllName

        Public DllNameValue, ReferencesValue, LibNameValue, ProjectPathValue, CompileIdValue, EntryPointValue As String
        Public DebugValue As Boolean
        Public CodeIdValue As Object

        Public Function DllName() As String Implements INetDllName.DllName
            Return DllNameValue
        End Function
        Public Function References() As String Implements INetDllName.References
            Return ReferencesValue
        End Function
        Public Function Debug() As Boolean Implements INetDllName.Debug
            Return DebugValue
        End Function
        Public Function LibName() As String Implements INetDllName.LibName
            Return LibNameValue
        End Function
        Public Function ProjectPath() As String Implements INetDllName.ProjectPath
            Return ProjectPathValue
        End Function
        Public Function CodeId() As Object Implements INetDllName.CodeId
            Return CodeIdValue
        End Function
        Public Function CompileId() As String Implements INetDllName.CompileId
            Return CompileIdValue
        End Function
        Public Function EntryPoint() As String Implements INetDllName.EntryPoint
            Return EntryPointValue
        End Function
    End Class

End Namespace
