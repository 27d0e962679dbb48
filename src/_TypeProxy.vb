Namespace FendaLin.Basic

' VB port of _TypeProxy.cs (kept out of the build): the proxy types that stand for script types in
' generic arguments. NetContextImpl finds them by name in this assembly.
Friend Class _TypeProxy

    Private Shared ReadOnly proxytypes_() As Type = {
        GetType(_TypeProxy0),
        GetType(_TypeProxy1),
        GetType(_TypeProxy2),
        GetType(_TypeProxy3),
        GetType(_TypeProxy4),
        GetType(_TypeProxy5),
        GetType(_TypeProxy6),
        GetType(_TypeProxy7)
    }

    ''' <summary>
    ''' Returns the proxy at the current index, then advances the index for the next call.
    ''' </summary>
    Friend Shared Function GetNextProxyType(ByRef proxyindex As Integer) As Type
        Dim type As Type = GetProxyType(proxyindex)
        proxyindex = proxyindex + 1
        Return type
    End Function

    ''' <summary>
    ''' Indexes past the eighth proxy all yield object instead of throwing.
    ''' </summary>
    Friend Shared Function GetProxyType(ByRef proxyindex As Integer) As Type
        If proxyindex >= proxytypes_.Length Then
            Return GetType(Object)
        Else
            Return proxytypes_(proxyindex)
        End If
    End Function
End Class

Friend Class _TypeProxy0 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy1 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy2 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy3 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy4 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy5 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy6 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy7 : Inherits _TypeProxy
End Class

End Namespace
