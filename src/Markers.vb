Imports System.Runtime.InteropServices

Namespace FendaLin.Basic

''' <summary>
''' Stands for a script name that resolves to more than one type; only GetType(_AmbiguousType) is
''' used.
''' </summary>
Friend NotInheritable Class _AmbiguousType
End Class

''' <summary>
''' The argument type of a script procedure passed where .NET wants a delegate; only
''' GetType(_Delegate) and its full name are used.
''' </summary>
Friend NotInheritable Class _Delegate
End Class

''' <summary>
''' The COM IDispatch interface, up to the members NetTypeImpl calls, in vtable order.
''' </summary>
<ComImport(), Guid("00020400-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IDispatch
    Sub GetTypeInfoCount(ByRef Count As UInteger)
    Sub GetTypeInfo(ByVal Index As UInteger, ByVal Lcid As Integer, ByRef TypeInfo As IntPtr)
End Interface

End Namespace
