' Stand-in for System.DirectoryServices.DirectoryEntry and DirectoryEntries off Windows: just the
' members that src/ calls, handed on to Novell.Directory.Ldap through LdapBinding.
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Implements IDisposable

        ' The server as the path names it; empty for a serverless path.
        Private ReadOnly mServer As String = ""
        Private ReadOnly mUserName As String
        Private ReadOnly mPassword As String
        Private mPath As String
        Private mDN As String = ""
        ' The schema class of an entry that is not yet in the directory.
        Private mNewClass As String
        Private mProperties As PropertyCollection

        Public Sub New()
            Me.New("")
        End Sub

        Public Sub New(path As String)
            Me.New(path, Nothing, Nothing)
        End Sub

        ''' <summary>LDAP://server[:port]/DN, LDAP://server, LDAP://DN, or empty for the local controller's default naming context.</summary>
        Public Sub New(path As String, username As String, password As String)
            mPath = If(path, "")
            mUserName = username
            mPassword = password
            Dim rest = mPath
            If rest.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase) Then rest = rest.Substring(7)
            If rest.Contains("/") Then
                mServer = rest.Substring(0, rest.IndexOf("/"c))
                mDN = rest.Substring(rest.IndexOf("/"c) + 1)
            ElseIf rest.Contains("=") Then
                mDN = rest
            Else
                mServer = rest
            End If
        End Sub

        ''' <summary>Wraps a member that Invoke("Members") hands out.</summary>
        Public Sub New(adsObject As Object)
            Me.New(DirectCast(adsObject, DirectoryEntry).Path, DirectCast(adsObject, DirectoryEntry).mUserName, DirectCast(adsObject, DirectoryEntry).mPassword)
        End Sub

        ''' <summary>Another entry of the same server and credentials.</summary>
        Friend Function Relative(dn As String, Optional loaded As LdapEntry = Nothing) As DirectoryEntry
            Dim entry As New DirectoryEntry("LDAP://" & If(mServer = "", "", mServer & "/") & dn, mUserName, mPassword)
            If loaded IsNot Nothing Then entry.mProperties = New PropertyCollection(Binding(), loaded)
            Return entry
        End Function

        Friend Function Binding() As LdapBinding
            Dim server = mServer
            If server = "" Then
                ' A serverless path binds to the domain that its DC= parts name, else to this machine.
                server = String.Join(".", mDN.Split(","c).Where(Function(p) p.Trim().StartsWith("DC=", StringComparison.OrdinalIgnoreCase)).Select(Function(p) p.Trim().Substring(3)))
                If server = "" Then server = "localhost"
            End If
            Return LdapBinding.Open(server, mUserName, mPassword)
        End Function

        Friend ReadOnly Property DistinguishedName As String
            Get
                If mDN = "" Then mDN = Binding().RootDse("defaultNamingContext")
                Return mDN
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return mPath
            End Get
        End Property

        ''' <summary>The first RDN, such as "CN=valmetra".</summary>
        Public ReadOnly Property Name As String
            Get
                Dim dn = DistinguishedName
                Dim i = 0
                Do While i < dn.Length AndAlso dn(i) <> ","c
                    If dn(i) = "\"c Then i += 1
                    i += 1
                Loop
                Return dn.Substring(0, Math.Min(i, dn.Length))
            End Get
        End Property

        ''' <summary>The most specific objectClass, which the directory gives last.</summary>
        Public ReadOnly Property SchemaClassName As String
            Get
                If mNewClass IsNot Nothing Then Return mNewClass
                Dim classes = Properties("objectClass")
                Return CStr(classes(classes.Count - 1))
            End Get
        End Property

        Public ReadOnly Property Guid As Guid
            Get
                Return New Guid(DirectCast(Properties("objectGUID")(0), Byte()))
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                If mProperties Is Nothing Then
                    mProperties = If(mNewClass IsNot Nothing, New PropertyCollection(Nothing, Nothing), New PropertyCollection(Binding(), Binding().Connection.Read(DistinguishedName)))
                End If
                Return mProperties
            End Get
        End Property

        Public ReadOnly Property Children As DirectoryEntries
            Get
                Return New DirectoryEntries(Me)
            End Get
        End Property

        ''' <summary>Adds a new entry to the directory, or writes what was changed; then the values are read again.</summary>
        Public Sub CommitChanges()
            Dim changed = Properties.Changed().ToList()
            If mNewClass IsNot Nothing Then
                Dim attributes As New LdapAttributeSet()
                attributes.Add(New LdapAttribute("objectClass", mNewClass))
                changed.ForEach(Sub(p) attributes.Add(LdapBinding.ToAttribute(p.Name, p.Values)))
                Binding().Connection.Add(New LdapEntry(DistinguishedName, attributes))
                mNewClass = Nothing
            ElseIf changed.Count > 0 Then
                Binding().Connection.Modify(DistinguishedName, changed.Select(Function(p) New LdapModification(LdapModification.REPLACE, LdapBinding.ToAttribute(p.Name, p.Values))).ToArray())
            End If
            mProperties = Nothing
        End Sub

        ''' <summary>SetPassword sets unicodePwd at once; Members gives one entry for each DN in member.</summary>
        Public Function Invoke(methodName As String, ParamArray args As Object()) As Object
            Select Case methodName.ToLowerInvariant()
                Case "setpassword"
                    Dim password = Text.Encoding.Unicode.GetBytes("""" & CStr(args(0)) & """")
                    Binding().Connection.Modify(DistinguishedName, New LdapModification(LdapModification.REPLACE, LdapBinding.ToAttribute("unicodePwd", {password})))
                    Return Nothing
                Case "members"
                    Return Properties("member").Values.Select(Function(dn) Relative(CStr(dn))).ToList()
                Case Else
                    Throw New NotSupportedException($"The stand-in has no method {methodName}.")
            End Select
        End Function

        Public Sub Close()
            mProperties = Nothing
        End Sub

        ''' <summary>As Close; the connection stays in LdapBinding's pool.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Friend Shared Function NewEntry(parent As DirectoryEntry, relativeName As String, schemaClassName As String) As DirectoryEntry
            Dim entry = parent.Relative(relativeName & "," & parent.DistinguishedName)
            entry.mNewClass = schemaClassName
            Return entry
        End Function
    End Class

    Public Class DirectoryEntries
        Implements IEnumerable

        Private ReadOnly mParent As DirectoryEntry

        Friend Sub New(parent As DirectoryEntry)
            mParent = parent
        End Sub

        ''' <summary>The direct children, read with all their values in one search.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim found = mParent.Binding().Search(mParent.DistinguishedName, LdapConnection.SCOPE_ONE, "(objectClass=*)", Nothing)
            Return found.Select(Function(e) mParent.Relative(e.DN, e)).GetEnumerator()
        End Function

        ''' <summary>A new entry below the parent, which CommitChanges adds; the name may have several parts.</summary>
        Public Function Add(name As String, schemaClassName As String) As DirectoryEntry
            Return DirectoryEntry.NewEntry(mParent, name, schemaClassName)
        End Function

        Public Sub Remove(entry As DirectoryEntry)
            mParent.Binding().Connection.Delete(entry.DistinguishedName)
        End Sub
    End Class

End Namespace
