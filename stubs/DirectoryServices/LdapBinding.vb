' Stand-in for Windows' ADSI, used by the System.DirectoryServices stand-in off Windows: one bound
' connection to a directory server through Novell.Directory.Ldap, and the schema that types its values.
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Friend Class LdapBinding
        Private Shared ReadOnly Opened As New Dictionary(Of String, LdapBinding)
        Private ReadOnly Syntaxes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private mRootDse As LdapEntry
        Public ReadOnly Property Connection As New LdapConnection()

        ''' <summary>One connection for each server and credentials; a failed bind is not kept.</summary>
        Public Shared Function Open(server As String, userName As String, password As String) As LdapBinding
            Dim key = $"{server}|{userName}|{password}"
            SyncLock Opened
                If Not Opened.ContainsKey(key) Then Opened(key) = New LdapBinding(server, userName, password)
                Return Opened(key)
            End SyncLock
        End Function

        Private Sub New(server As String, userName As String, password As String)
            Dim host = server, port = LdapConnection.DEFAULT_PORT
            If server.Contains(":") Then
                host = server.Split(":"c)(0)
                port = CInt(server.Split(":"c)(1))
            End If
            Connection.Connect(host, port)
            ' Without a user name the connection stays anonymous; ADSI would instead bind as the
            ' calling Windows account.
            If Not String.IsNullOrEmpty(userName) Then Connection.Bind(LdapConnection.Ldap_V3, userName, password)
        End Sub

        Public Function RootDse(name As String) As String
            If mRootDse Is Nothing Then mRootDse = Connection.Read("", {"defaultNamingContext", "schemaNamingContext"})
            Return mRootDse.getAttribute(name).StringValue
        End Function

        Public Function Search(baseDN As String, scope As Integer, filter As String, attributes As String()) As List(Of LdapEntry)
            Dim constraints As New LdapSearchConstraints() With {.MaxResults = 0}
            Dim found = Connection.Search(baseDN, scope, filter, attributes, False, constraints)
            Dim result As New List(Of LdapEntry)
            While found.hasMore()
                Try
                    result.Add(found.next())
                Catch ex As LdapReferralException
                    ' Other naming contexts are not followed.
                End Try
            End While
            Return result
        End Function

        ''' <summary>The values of an attribute typed by its syntax in the directory's schema, as ADSI gives them.</summary>
        Public Function Values(attribute As LdapAttribute) As List(Of Object)
            Select Case Syntax(attribute.Name)
                Case "2.5.5.9"
                    Return attribute.StringValueArray.Select(Function(v) CObj(Integer.Parse(v))).ToList()
                Case "2.5.5.8"
                    Return attribute.StringValueArray.Select(Function(v) CObj(v = "TRUE")).ToList()
                Case "2.5.5.10", "2.5.5.17"
                    Return attribute.ByteValueArray.Select(Function(v) CObj(ToBytes(v))).ToList()
                Case Else
                    Return attribute.StringValueArray.Select(Function(v) CObj(v)).ToList()
            End Select
        End Function

        Private Function Syntax(attributeName As String) As String
            SyncLock Syntaxes
                If Not Syntaxes.ContainsKey(attributeName) Then
                    Dim found = Search(RootDse("schemaNamingContext"), LdapConnection.SCOPE_ONE,
                                       $"(&(objectClass=attributeSchema)(lDAPDisplayName={EscapeFilter(attributeName)}))", {"attributeSyntax"})
                    Syntaxes(attributeName) = If(found.Count = 1, found(0).getAttribute("attributeSyntax").StringValue, "")
                End If
                Return Syntaxes(attributeName)
            End SyncLock
        End Function

        Public Shared Function ToAttribute(name As String, values As IEnumerable(Of Object)) As LdapAttribute
            Dim attribute As New LdapAttribute(name)
            For Each value In values
                If TypeOf value Is Byte() Then
                    attribute.addValue(ToSBytes(value))
                Else
                    attribute.addValue(CStr(value))
                End If
            Next
            Return attribute
        End Function

        Public Shared Function ToBytes(values As SByte()) As Byte()
            Dim result(values.Length - 1) As Byte
            Buffer.BlockCopy(values, 0, result, 0, values.Length)
            Return result
        End Function

        Public Shared Function ToSBytes(values As Byte()) As SByte()
            Dim result(values.Length - 1) As SByte
            Buffer.BlockCopy(values, 0, result, 0, values.Length)
            Return result
        End Function

        ''' <summary>A value written into a search filter (RFC 4515): a string, or the bytes of a binary value.</summary>
        Public Shared Function EscapeFilter(value As Object) As String
            If TypeOf value Is Byte() Then Return String.Concat(DirectCast(value, Byte()).Select(Function(b) "\" & b.ToString("x2")))
            Return CStr(value).Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
        End Function
    End Class

End Namespace
