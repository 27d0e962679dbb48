' Stand-in for Microsoft.VisualBasic.Interaction.CallByName (Visual Basic's run-time library), for
' FendaLin.Basic's unqualified calls (NetBoxImpl's dynamic fields, indexes and Length): on Mono,
' CallByName(value, "", CallType.Get, index) on a DynamicObject throws MissingMemberException ("No
' default member found") where NewLateBinding.LateIndexGet reaches its TryGetIndex. Compiled into
' App (src/App.vbproj); a module in FendaLin.Basic is found before the imported run-time library.

Imports Microsoft.VisualBasic.CompilerServices

Namespace FendaLin.Basic

Friend Module _Interaction
    ''' <summary>
    ''' Gets, sets or calls the member ProcName of ObjectRef late bound through NewLateBinding; the
    ''' empty name with CallType.Get reads the default member, that is the index given in Args.
    ''' </summary>
    Friend Function CallByName(ByVal ObjectRef As Object, ByVal ProcName As String, ByVal UseCallType As CallType, ByVal ParamArray Args() As Object) As Object
        Select Case UseCallType
            Case CallType.Get
                If ProcName = "" Then Return NewLateBinding.LateIndexGet(ObjectRef, Args, Nothing)
                Return NewLateBinding.LateGet(ObjectRef, Nothing, ProcName, Args, Nothing, Nothing, Nothing)
            Case CallType.Let, CallType.Set
                NewLateBinding.LateSet(ObjectRef, Nothing, ProcName, Args, Nothing, Nothing)
                Return Nothing
            Case Else
                Return NewLateBinding.LateCall(ObjectRef, Nothing, ProcName, Args, Nothing, Nothing, Nothing, False)
        End Select
    End Function
End Module

End Namespace
