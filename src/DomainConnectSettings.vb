Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement

''' <summary>
''' Holds a directory path plus optional credentials, and TestConnection reports whether a bind with
''' them can list the root's children.
''' </summary>
Public Class DomainConnectSettings
    Public Property DomainPath As String = String.Empty
    Public Property UserName As String = String.Empty
    Public Property Password As String = String.Empty

    ''' <summary>
    ''' DirectoryEntry binds lazily, so the child enumeration below is what actually contacts
    ''' the directory. Any failure is returned as ErrorMessage instead of thrown.
    ''' </summary>
    Public Function TestConnection() As DomainConnectionResult
        Dim result = New DomainConnectionResult()

        Dim dirEntry As DirectoryEntry = Nothing
        Try
            ' Both the empty-path branch and the empty-user branch use the path-only constructor,
            ' so a Password set without a UserName is never passed on.
            If String.IsNullOrEmpty(DomainPath) Then
                dirEntry = New DirectoryEntry(DomainPath)
            ElseIf String.IsNullOrEmpty(UserName) Then
                dirEntry = New DirectoryEntry(DomainPath)
            Else
                ' Credentials are supplied only when both DomainPath and UserName are non-empty.
                dirEntry = New DirectoryEntry(DomainPath, UserName, Password)
            End If

            If Not dirEntry.Children Is Nothing Then
                ' Each enumerated child is a new DirectoryEntry that is disposed at once; only the
                ' act of enumerating matters here.
                For Each item As DirectoryEntry In dirEntry.Children
                    item.Dispose()
                Next
                ' Reached only if enumerating every child succeeded.
                result.ConnectionOk = True
            End If
        Catch ex As Exception
            ' Only the message is kept, so the exception type and stack trace do not reach the
            ' caller.
            result.ErrorMessage = ex.Message
            result.ConnectionOk = False
        Finally
            ' The root entry is disposed on both success and failure, and the Nothing check covers
            ' an exception thrown before dirEntry was assigned.
            If dirEntry IsNot Nothing Then dirEntry.Dispose()
        End Try

        Return result
    End Function
End Class

Namespace Types
    ''' <summary>
    ''' Has the same properties and TestConnection logic as the class of the same name outside this
    ''' namespace, so any change to one should be made in both.
    ''' </summary>
    Public Class DomainConnectSettings
        Public Property DomainPath As String = String.Empty
        Public Property UserName As String = String.Empty
        Public Property Password As String = String.Empty

        ''' <summary>
        ''' The constructor does not connect. Enumerating children forces the bind, and exceptions
        ''' become ErrorMessage with ConnectionOk False.
        ''' </summary>
        Public Function TestConnection() As DomainConnectionResult
            Dim result = New DomainConnectionResult()

            Dim dirEntry As DirectoryEntry = Nothing
            Try
                If String.IsNullOrEmpty(DomainPath) Then
                    dirEntry = New DirectoryEntry(DomainPath)
                ElseIf String.IsNullOrEmpty(UserName) Then
                    dirEntry = New DirectoryEntry(DomainPath)
                Else
                    dirEntry = New DirectoryEntry(DomainPath, UserName, Password)
                End If

                If Not dirEntry.Children Is Nothing Then
                    For Each item As DirectoryEntry In dirEntry.Children
                        item.Dispose()
                    Next
                    result.ConnectionOk = True
                End If
            Catch ex As Exception
                result.ErrorMessage = ex.Message
                result.ConnectionOk = False
            Finally
                If dirEntry IsNot Nothing Then dirEntry.Dispose()
            End Try

            Return result
        End Function
    End Class
End Namespace
