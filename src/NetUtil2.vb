Imports System.Runtime.InteropServices

Namespace FendaLin.Basic
''' <summary>
''' Extension to NetUtil
''' </summary>
Public Class NetUtil2
  ''' <summary>
  ''' Allow creation of a NetBox with a value without having to design a composite factory
  ''' </summary>
  Public Function CreateBox(pnetutil As IntPtr, value As Object) As INetBox
    ' pnetutil must point to a COM object implementing INetUtil, otherwise the cast throws
    ' InvalidCastException.
    Dim netutil = DirectCast(Marshal.GetObjectForIUnknown(pnetutil), INetUtil)
    Dim netbox = netutil.CreateBox()
    netbox.SetValue(value)
    Return netbox
  End Function

End Class
End Namespace
