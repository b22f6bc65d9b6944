''' <summary>
''' Hold the results of directory lookups and domain checks: a found entry paired with its request
''' id, a connection status with an error text, and flags and strings describing a domain read.
''' </summary>
Public Class GetObjectResult
    Public Property RequestId As Guid = Guid.Empty
    Public Property Name As String = String.Empty

    Public Property ResultObject As System.DirectoryServices.DirectoryEntry = Nothing

    Public Sub New(id As Guid, resultObj As System.DirectoryServices.DirectoryEntry)
        Me.RequestId = id
        Me.ResultObject = resultObj
        ' Name falls back to an empty string when no entry was found.
        Me.Name = If(resultObj?.Name, String.Empty)
    End Sub
End Class

Public Class DomainConnectionResult
    Public Property ConnectionOk As Boolean = False
    Public Property ErrorMessage As String = String.Empty
End Class

Public Class ReadDomainResult
    Public Property ReadSuccessful As Boolean
    Public Property ContainerFound As Boolean
    Public Property IsInDomainEnviroment As Boolean
    Public Property DomainEntryInitDone As Boolean
    Public Property ValmeTraContainerPath As String = String.Empty
    Public Property ContainerInfoString As String = String.Empty
    Public Property TryedLocalFileConnect As Boolean
    Public Property ContainerInspectionResult As String = String.Empty
End Class
