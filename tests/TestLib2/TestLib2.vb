Namespace TestLib

    ''' <summary>
    ''' Shares the full name TestLib.Twin with the Twin class in TestLib.vb.
    ''' </summary>
    Public Class Twin
    End Class

End Namespace
