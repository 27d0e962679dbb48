Namespace FendaLin.Basic

''' <summary>
''' Stands in for System.Diagnostics.Debug for scripts, which reach it by its full name: its text
''' goes to the host's debug window through the ComCallbackImpl of the latest NetFactory.
''' </summary>
Public NotInheritable Class _Debug

    Friend Shared CallbackImpl As ComCallbackImpl

    Private Sub New()
    End Sub

    Public Shared Sub Clear()
        If CallbackImpl IsNot Nothing Then CallbackImpl.DebugClear()
    End Sub

    Public Shared Sub Write(ByVal Value As Object)
        If CallbackImpl IsNot Nothing Then CallbackImpl.DebugPrint(Convert.ToString(Value))
    End Sub

    Public Shared Sub WriteLine(ByVal Value As Object)
        Write(Value)
        If CallbackImpl IsNot Nothing Then CallbackImpl.DebugPrintLine()
    End Sub

    Public Shared Sub Print(ByVal Message As String)
        WriteLine(Message)
    End Sub

End Class

End Namespace
