Imports System.Runtime.InteropServices
Imports System.Text

Namespace FendaLin.Basic

''' <summary>
''' The global assembly cache, listed through fusion.dll's documented API (CreateAssemblyEnum,
''' IAssemblyEnum, IAssemblyName).
''' </summary>
Friend Class _Fusion

    Private Const ASM_CACHE_GAC As Integer = 2
    Private Const CANOF_PARSE_DISPLAY_NAME As Integer = 1
    ' Version, culture and public key token.
    Private Const ASM_DISPLAYF_NAME As Integer = &H7

    ''' <summary>
    ''' PreserveSig makes each member return its HRESULT instead of throwing; the members must stay
    ''' in vtable order, so the unused ones before GetDisplayName are still declared.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("CD193BC0-B4BC-11d2-9833-00C04FC31D2E")>
    Private Interface IAssemblyName
        <PreserveSig()> Function SetProperty(ByVal PropertyId As Integer, ByVal pvProperty As IntPtr, ByVal cbProperty As Integer) As Integer
        <PreserveSig()> Function GetProperty(ByVal PropertyId As Integer, ByVal pvProperty As IntPtr, ByRef pcbProperty As Integer) As Integer
        <PreserveSig()> Function FinalizeName() As Integer
        <PreserveSig()> Function GetDisplayName(<MarshalAs(UnmanagedType.LPWStr)> ByVal szDisplayName As StringBuilder, ByRef pccDisplayName As Integer, ByVal dwDisplayFlags As Integer) As Integer
    End Interface

    ''' <summary>
    ''' Only GetNextAssembly is declared, and it needs no others because it comes first after
    ''' IUnknown.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("21b8916c-f28e-11d2-a473-00c04f8ef448")>
    Private Interface IAssemblyEnum
        <PreserveSig()> Function GetNextAssembly(ByVal pvReserved As IntPtr, <Out()> ByRef ppName As IAssemblyName, ByVal dwFlags As Integer) As Integer
    End Interface

    <DllImport("fusion.dll")>
    Private Shared Function CreateAssemblyEnum(<Out()> ByRef pEnum As IAssemblyEnum, ByVal pUnkReserved As IntPtr, ByVal pName As IAssemblyName, ByVal dwFlags As Integer, ByVal pvReserved As IntPtr) As Integer
    End Function

    <DllImport("fusion.dll")>
    Private Shared Function CreateAssemblyNameObject(<Out()> ByRef ppAssemblyNameObj As IAssemblyName, <MarshalAs(UnmanagedType.LPWStr)> ByVal szAssemblyName As String, ByVal dwFlags As Integer, ByVal pvReserved As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Enumerates the assemblies of the cache whose name matches name, or all of them for Nothing.
    ''' </summary>
    Friend Class AssemblyCacheEnum
        Private enum_ As IAssemblyEnum

        Public Sub New(ByVal name As String)
            ' With no name the filter stays Nothing, so CreateAssemblyEnum gets no filter and the
            ' whole cache is listed.
            Dim filter As IAssemblyName = Nothing
            If name IsNot Nothing Then Marshal.ThrowExceptionForHR(CreateAssemblyNameObject(filter, name, CANOF_PARSE_DISPLAY_NAME, IntPtr.Zero))
            ' A failing HRESULT from either call throws here, so the constructor never leaves a
            ' half-built enumerator silently.
            Marshal.ThrowExceptionForHR(CreateAssemblyEnum(enum_, IntPtr.Zero, filter, ASM_CACHE_GAC, IntPtr.Zero))
        End Sub

        ''' <summary>
        ''' The display name of the next assembly; Nothing at the end.
        ''' </summary>
        Public Function GetNextAssembly() As String
            Dim name As IAssemblyName = Nothing
            ' Any nonzero HRESULT, whether the end of the list or an error, and a missing name all
            ' give Nothing, so callers can't tell an error from the end.
            If enum_ Is Nothing OrElse enum_.GetNextAssembly(IntPtr.Zero, name, 0) <> 0 OrElse name Is Nothing Then Return Nothing
            Dim length As Integer = 0
            ' The first call passes no buffer and is used only to learn the display name's length
            ' in characters in length; its return code is ignored, and a length of 0 ends with
            ' Nothing.
            name.GetDisplayName(Nothing, length, ASM_DISPLAYF_NAME)
            If length = 0 Then Return Nothing
            ' The capacity comes from the length reported by the first call, and the second call
            ' gets that same length back as the buffer size.
            Dim sb As New StringBuilder(length)
            ' Unlike the checks above, a failure at this point throws instead of returning
            ' Nothing.
            Marshal.ThrowExceptionForHR(name.GetDisplayName(sb, length, ASM_DISPLAYF_NAME))
            Return sb.ToString()
        End Function
    End Class

End Class

End Namespace
