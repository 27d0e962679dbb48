' Three classes bridge a COM host and .NET code loaded into an application domain. _AppDomain
' caches assemblies loaded from files by dll name, passes them to _DynamicDllManager for
' initialization and termination, and can serve cached assemblies back through the domain's
' AssemblyResolve event. ComCallback wraps the host's ICOMCallback and forwards each call to it,
' converting some returned INetBox values to their implementations. ComCallbackImpl, a
' MarshalByRefObject, is the .NET-facing side: it wraps NetBoxImpl arguments before calling the
' attached ComCallback and unwraps what comes back. AttachCallback must run before ComCallbackImpl
' can reach the host, and Detach releases the COM object.
Imports FendaLin.Basic
Imports System

Namespace FendaLin.Basic

  '================================================================================
  '====== _AppDomain
  Friend Class _AppDomain
    Inherits MarshalByRefObject

    ''' <summary>
    ''' When appdom is Nothing the current domain is used but name_ is never set, so Name returns
    ''' Nothing; only an explicitly passed domain records its FriendlyName.
    ''' </summary>
    Public Sub New(factoryimpl as NetFactoryImpl, appdom as AppDomain)
      factoryimpl_ = factoryimpl
      if (appdom is Nothing) Then
        appdomain_ = AppDomain.CurrentDomain()
      else
        appdomain_ = appdom
        name_ = appdomain_.FriendlyName()
      end if
    End Sub

    Public ReadOnly Property Name as string
      Get
        return name_
      End Get
    End Property

    ''' <summary>
    ''' The executing assembly is matched first because it is never stored in dynassembs_. Cached
    ''' assemblies are then compared by exact FullName, unlike the case-insensitive dictionary key.
    ''' Returning Nothing leaves the request unresolved.
    ''' </summary>
    Private Function ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
      If (args.Name = System.Reflection.Assembly.GetExecutingAssembly().FullName) Then
        Return System.Reflection.Assembly.GetExecutingAssembly()
      End If
      For Each de as KeyValuePair(Of String, System.Reflection.Assembly) In dynassembs_
        If ( de.Value.FullName() = args.Name) Then
          Return de.Value
        End If
      Next
      Return nothing
    End Function

    Public Function COMInteropPath(ByVal typelib As System.Runtime.InteropServices.ComTypes.ITypeLib, ByVal name As String) As String
      return _DynamicDllManager.COMInteropPath(typelib, name)
    End Function


    ''' <summary>
    ''' AddressOf on the same method and instance yields equal delegates, so disabling removes a
    ''' handler added earlier; enabling twice adds two handlers, which then need two disables.
    ''' </summary>
    Public Sub EnableAssemblyResolve(ByVal enable as Boolean)
      if (enable) then
        AddHandler appdomain_.AssemblyResolve, AddressOf ResolveAssembly
      else
        RemoveHandler appdomain_.AssemblyResolve, AddressOf ResolveAssembly
      End If
    End Sub

    ''' <summary>
    ''' A cache miss loads the file from the path given by GetDllPath; any exception from LoadFrom
    ''' is swallowed, and the method returns Nothing with nothing cached. InitializeDll runs on
    ''' every successful call, cache hits included, so loading the same dll twice initializes it
    ''' twice with the latest callback. Each call returns a new NetBoxImpl.
    ''' </summary>
    Public Function LoadAssemblyCompiledDll(ByVal DllName as INetDllName, ByVal CallBackImpl As ComCallbackImpl) As NetBoxImpl
      Dim assem as System.Reflection.Assembly = Nothing
      If (Not dynassembs_.TryGetValue(DllName.DllName(), assem)) Then
        Try
          assem = System.Reflection.Assembly.LoadFrom(_DynamicDllManager.GetDllPath(DllName))
        Catch ex As Exception
        End Try
        If (assem Is Nothing) Then
          Return Nothing
        Else
          dynassembs_.Add(DllName.DllName(), assem)
        End If
      End If

      _DynamicDllManager.InitializeDll(DllName, assem, CallBackImpl)

      Return new NetBoxImpl(factoryimpl_, assem)
    End Function

    ''' <summary>
    ''' TerminateDll runs only for a cached dll, and the entry stays in dynassembs_, so a later load
    ''' reuses the same assembly and initializes it again.
    ''' </summary>
    Public Sub UnloadAssemblyCompiledDll(ByVal DllName as INetDllName)
      Dim asm as System.Reflection.Assembly = nothing
      If (dynassembs_.TryGetValue(DllName.DllName(), asm)) Then
        _DynamicDllManager.TerminateDll(DllName, asm)
      End If
    End Sub

    Private factoryimpl_ as NetFactoryImpl = Nothing
    Private appdomain_ as System.AppDomain
    Private name_ as string

    ''' <summary>
    ''' Keys use OrdinalIgnoreCase, so dll names differing only in letter case share one entry and
    ''' one loaded assembly.
    ''' </summary>
    Private dynassembs_ As Dictionary(Of String, System.Reflection.Assembly) = New Dictionary(Of String, System.Reflection.Assembly)(StringComparer.OrdinalIgnoreCase)

  End Class

  '================================================================================
  '====== ComCallback
  <System.Runtime.InteropServices.Guid("370678A8-24B3-44ed-8BFF-AF34D17CC1A5")>
  Public Class ComCallback
    Inherits NetDef
    Implements ICOMCallback

    Friend Sub New(comcallback as ICOMCallback)
      comcallback_ = comcallback
    End Sub

    ''' <summary>
    ''' ReleaseComObject drops this wrapper's hold on the host object. Every forwarding method
    ''' dereferences comcallback_ without a check, so none may be called after Detach.
    ''' </summary>
    Friend Sub Detach()
      System.Runtime.InteropServices.Marshal.ReleaseComObject(comcallback_)
      comcallback_ = nothing
    End Sub

    Private comcallback_ as ICOMCallback

    public Function ComDelegateInvoke( ComDelegate as IntPtr, ByRef Args() As INetBox) as INetBox Implements ICOMCallback.ComDelegateInvoke
      return comcallback_.ComDelegateInvoke(ComDelegate, Args)
    End Function

    ''' <summary>
    ''' Host exceptions are swallowed here and become Nothing, whereas FindProxyNetType lets them
    ''' propagate.
    ''' </summary>
    Public Function FindNetType( ByVal LookupName as String) as INetType  Implements ICOMCallback.FindNetType
      Try
        Return comcallback_.FindNetType(LookupName)
      Catch ex As Exception
      End Try
      return Nothing
    End Function

    Public Sub DebugClear() Implements ICOMCallback.DebugClear
      comcallback_.DebugClear()
    End Sub

    Public Sub DebugPrint(ByVal Text as String) Implements ICOMCallback.DebugPrint
      comcallback_.DebugPrint(Text)
    End Sub

    Public Sub DebugPrintLine() Implements ICOMCallback.DebugPrintLine
      comcallback_.DebugPrintLine()
    End Sub

    ''' <summary>
    ''' A host result that is an INetBox is converted with NetBox.Impl so the .NET side receives an
    ''' implementation object; ComCallbackImpl.GetExtension then unwraps it to its raw value. Other
    ''' objects pass through unchanged.
    ''' </summary>
    Public Function GetExtension(ByVal Project As String, ByVal CompileId As String, ByVal Name as string) as Object Implements ICOMCallback.GetExtension
      Dim obj as Object = comcallback_.GetExtension(Project, CompileId, Name)
      Dim box as INetBox = TryCast(obj, INetBox)
      If ( box Is Nothing ) Then
        Return obj
      Else
        Return NetBox.Impl(box)
      End If
    End Function

    ''' <summary>
    ''' Same conversion as GetExtension: boxed results become implementations, anything else is
    ''' returned as is.
    ''' </summary>
    Public Function ModuleInstance(ByVal Project As String, ByVal CompileId As String, ByVal Name as string, ByVal CreateNew As Boolean) as Object Implements ICOMCallback.ModuleInstance
      Dim obj as Object = comcallback_.ModuleInstance(Project, CompileId, Name, CreateNew)
      Dim box as INetBox = TryCast(obj, INetBox)
      If ( box Is Nothing ) Then
        Return obj
      Else
        Return NetBox.Impl(box)
      End If
    End Function

    ''' <summary>
    ''' If the host returns something other than an INetBox, TryCast yields Nothing, and that
    ''' Nothing is what NetBox.Impl receives.
    ''' </summary>
    Public Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal NetType As INetType) As Object Implements ICOMCallback.CreateNetDelegate
      return NetBox.Impl(TryCast(comcallback_.CreateNetDelegate(ComDelegate, NetType), INetBox))
    End Function

    Public Function ConvertableTo(ByVal TypeInfoFrom As IntPtr, ByVal TypeInfoTo As IntPtr) As Boolean Implements ICOMCallback.ConvertableTo
      return comcallback_.ConvertableTo(TypeInfoFrom, TypeInfoTo)
    End Function

    Public Function GetModuleProxy(ByVal Obj As IntPtr, ByVal VT As Integer) As IntPtr Implements ICOMCallback.GetModuleProxy
      Return comcallback_.GetModuleProxy(Obj, VT)
    End Function

    Public Function IsMacroObject(ByVal Obj As IntPtr) As Boolean Implements ICOMCallback.IsMacroObject
      Return comcallback_.IsMacroObject(Obj)
    End Function

    Public Function FindProxyNetType(ByVal LookupName As String) As INetType Implements ICOMCallback.FindProxyNetType
      Return comcallback_.FindProxyNetType(LookupName)
    End Function

    Public Function GetVTName(ByVal VT As Integer) As String Implements ICOMCallback.GetVTName
      Return comcallback_.GetVTName(VT)
    End Function

    Public Function IsComType(ByVal Name As String) As Boolean Implements ICOMCallback.IsComType
      Return comcallback_.IsComType(Name)
    End Function
  End Class

    '================================================================================
  '====== ComCallbackImpl
  <System.Runtime.InteropServices.Guid("370678A8-24B2-44ed-8BFF-AF34D17CC1A5")>
  Public Class ComCallbackImpl
    Inherits MarshalByRefObject

    Friend Sub New(factoryimpl as NetFactoryImpl)
      factoryimpl_ = factoryimpl
    End Sub

    Public ReadOnly Property FactoryImpl() as NetFactoryImpl
      Get
        return factoryimpl_
      End Get
    End Property

    ''' <summary>
    ''' Until this is called callback_ is Nothing. ComDelegateInvoke, both lookups, the debug
    ''' methods and GetVTName check for that, but GetExtension, ModuleInstance, CreateNetDelegate,
    ''' ConvertableTo, GetModuleProxy and IsMacroObject dereference it directly.
    ''' </summary>
    Friend Sub AttachCallback(callback as ComCallback)
      callback_ = callback
    End Sub

    ''' <summary>
    ''' A zero delegate pointer or a missing callback returns Nothing and leaves Args untouched.
    ''' Otherwise the arguments are wrapped, passed by reference so the host can replace elements,
    ''' then converted back and reassigned to Args so the caller sees any changes.
    ''' </summary>
    Public Function ComDelegateInvoke( ComDelegate as IntPtr, ByRef Args() As NetBoxImpl) as NetBoxImpl
      If (ComDelegate = IntPtr.Zero OrElse callback_ Is Nothing) Then
        return Nothing
      End If
      Dim boxes() as INetBox = NetBox.Wraps(Args)
      Dim ret as INetBox = callback_.ComDelegateInvoke(ComDelegate, boxes)
      Args = NetBox.Impls(boxes)
      return NetBox.Impl(ret)
    End Function

    ''' <summary>
    ''' The host's INetType result is converted to its implementation with NetType.Impl.
    ''' </summary>
    Public Function FindNetTypeImpl(ByVal LookupName as String) as NetTypeImpl
      If ( callback_ is Nothing ) Then Return Nothing
        return NetType.Impl(callback_.FindNetType(LookupName))
    End Function

    Public Function FindProxyNetTypeImpl(ByVal LookupName as String) as NetTypeImpl
      If ( callback_ is Nothing ) Then Return Nothing
        return NetType.Impl(callback_.FindProxyNetType(LookupName))
    End Function

    Public Sub DebugClear()
      If Not (callback_ is Nothing) Then
        callback_.DebugClear()
      End If
    End Sub

    Public Sub DebugPrint(ByVal Text as String)
      If Not (callback_ is Nothing) Then
        callback_.DebugPrint(Text)
      End If
    End Sub

    Public Sub DebugPrintLine()
      If Not (callback_ is Nothing) Then
        callback_.DebugPrintLine()
      End If
    End Sub

    ''' <summary>
    ''' A NetBoxImpl result is unwrapped with GetValueRaw so the caller gets the underlying value
    ''' rather than the box.
    ''' </summary>
    Public Function GetExtension(ByVal Project As String, ByVal CompileId As String, ByVal Name as string) as Object
      Dim obj as Object = callback_.GetExtension(Project, CompileId, Name)
      Dim box as NetBoxImpl = TryCast(obj, NetBoxImpl)
      If ( box Is Nothing ) Then
        Return obj
      Else
        Return box.GetValueRaw()
      End If
    End Function

    Public Function ModuleInstance(ByVal Project As String, ByVal CompileId As String, ByVal Name as string, ByVal CreateNew As Boolean) as Object
      Dim obj as Object = callback_.ModuleInstance(Project, CompileId, Name, CreateNew)
      Dim box as NetBoxImpl = TryCast(obj, NetBoxImpl)
      If ( box Is Nothing ) Then
        Return obj
      Else
        Return box.GetValueRaw()
      End If
    End Function

    Public Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal NetTypeImpl As NetTypeImpl) As Object
      ' The type implementation is wrapped for the host; the result is returned only when it is a
      ' NetBoxImpl, otherwise Nothing.
      return TryCast(callback_.CreateNetDelegate(ComDelegate, NetType.Wrap(NetTypeImpl)), NetBoxImpl)
    End Function

    Public Function ConvertableTo(ByVal TypeInfoFrom As IntPtr, ByVal TypeInfoTo As IntPtr) As Boolean
      return callback_.ConvertableTo(TypeInfoFrom, TypeInfoTo)
    End Function

    Public Function GetModuleProxy(ByVal Obj As IntPtr, ByVal VT As Integer) As IntPtr
      Return callback_.GetModuleProxy(Obj, VT)
    End Function

    Public Function IsMacroObject(ByVal Obj As IntPtr) As Boolean
      Return callback_.IsMacroObject(Obj)
    End Function

    Public Function GetVTName(ByVal VT As Integer) As String
      ' Returns an empty string instead of failing when no callback is attached.
      If ( callback_ is Nothing ) Then Return ""
        return callback_.GetVTName(VT)
    End Function

    private factoryimpl_ as NetFactoryImpl = Nothing
    ''' <summary>
    ''' Friend access lets other code in this assembly read or replace the callback directly,
    ''' bypassing AttachCallback.
    ''' </summary>
    Friend callback_ as ComCallback = Nothing
  End Class

End Namespace
