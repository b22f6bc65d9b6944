Namespace Types
Public Class DomainConnectionResult

    ''' <summary>
    ''' Defaults mean not connected and no error until a caller sets them.
    ''' </summary>
    Public Property ConnectionOk As Boolean = False
    Public Property ErrorMessage As String = String.Empty

End Class
End Namespace
