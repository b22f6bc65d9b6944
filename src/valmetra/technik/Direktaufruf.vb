' Plain property containers for SQL Server access data and for notification server and API URLs;
' they hold no logic.
Imports Newtonsoft.Json

Namespace valmetra.technik
Public Class ALNOVIOEnviromentInfos
    ''' <summary>
    ''' The SQL fields start as Nothing, unlike the endpoint fields below, which start as empty
    ''' strings.
    ''' </summary>
    Public Property SqlServer_Host As String = Nothing
    Public Property SqlServer_Instance As String = Nothing
    Public Property SqlServer_Username As String = Nothing
    Public Property SqlServer_Password As String = Nothing
    Public Property NotificationServerInternal As String = String.Empty
    Public Property NotificationServerExternal As String = String.Empty
    Public Property ApiUrlExternal As String = String.Empty
    Public Property ApiUrlInternal As String = String.Empty
End Class

''' <summary>
''' Login profile naming one database on a SQL Server instance; every field defaults to an empty
''' string.
''' </summary>
Public Class ALNOVIOSqlAnmeldeprofil

    Public Property Server As String = String.Empty ' des SQL-Servers
    Public Property ServerInstance As String = String.Empty ' des SQL-Servers
    Public Property SqlUsername As String = String.Empty
    Public Property SqlPasswort As String = String.Empty ' verschlüsselt. Es muss ein SQL-Login sein
    Public Property DatabaseName As String = String.Empty


End Class

End Namespace
