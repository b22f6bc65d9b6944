' Wraps Active Directory group and user entries in plain objects and holds connection settings for
' SQL Server, notification and API endpoints. A group keeps its DirectoryEntry private and needs
' it to load members and to add or remove users. Membership changes go through static helpers and
' pass the user's objectGUID and the group's Name. Each member found becomes an ADUser, which
' copies selected attributes once when it is built. The Types namespace has the same group and
' user classes, but they call ActiveDirectoryService instead of valmetra.technik.VellaVia.
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports VellaVia.Types

''' <summary>
''' The SQL Server fields start as Nothing while the endpoint fields start empty, so a caller
''' testing whether a value is unset must check for the matching default.
''' </summary>
Public Class ALNOVIOEnviromentInfos
    Public Sub New()

    End Sub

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
''' Every field starts as an empty string, never Nothing.
''' </summary>
Public Class ALNOVIOSqlAnmeldeprofil
    Public Property Server As String = String.Empty
    Public Property ServerInstance As String = String.Empty
    Public Property SqlUsername As String = String.Empty
    Public Property SqlPasswort As String = String.Empty
    Public Property DatabaseName As String = String.Empty
End Class

Public Class AdObjektschutzGruppe
    ''' <summary>
    ''' Only the entry constructor sets this field; while it is Nothing, LoadZuordnungen leaves the
    ''' list empty and AddUser and RemoveUser return False without calling out.
    ''' </summary>
    Private Entry As DirectoryEntry
    Private mName As String = String.Empty
    Private mSamName As String = String.Empty
    Private mZugeordneteBenutzer As New List(Of ADUser)

    Public Sub New()

    End Sub

    Public Sub New(entry As DirectoryEntry)
        Me.New()
        If Not entry Is Nothing Then
            If Not String.IsNullOrEmpty(entry.Name) Then
                ' Strips the relative-name prefix, so "CN=Sales Team" becomes "Sales Team"; only
                ' the exact "CN=" and "cn=" forms are removed, so a mixed form such as "Cn=" stays
                ' in the name.
                Me.Name = entry.Name.Replace("CN=", "")
                Me.Name = Me.Name.Replace("cn=", "")
                Me.Name = Me.Name.Trim()

                ' SamName is read only when the entry has a non-empty name; otherwise it keeps its
                ' empty default.
                Me.SamName = valmetra.technik.VellaVia.GetProperty(entry, "sAMAccountName")
            End If
        End If

        Me.Entry = entry
    End Sub

    Public Property Name As String
        Get
            Return Me.mName
        End Get
        Set(value As String)
            Me.mName = value
        End Set
    End Property

    Public Property SamName As String
        Get
            Return Me.mSamName
        End Get
        Set(value As String)
            Me.mSamName = value
        End Set
    End Property

    Public Property ZugeordneteBenutzer As List(Of ADUser)
        Get
            Return Me.mZugeordneteBenutzer
        End Get
        Set(value As List(Of ADUser))
            Me.mZugeordneteBenutzer = value
        End Set
    End Property

    Public Sub LoadZuordnungen()
        ' Each call assigns a new list, so a list reference a caller took earlier keeps its old
        ' contents.
        ZugeordneteBenutzer = New List(Of ADUser)
        If Not Entry Is Nothing Then

            ' Members is invoked on the native group object; each member it yields is wrapped in a
            ' DirectoryEntry and read once into an ADUser.
            Dim members = Entry.Invoke("Members", Nothing)
            For Each objUser As Object In members
                Dim memberEntry As New DirectoryEntry(objUser)
                If Not memberEntry Is Nothing Then
                    ZugeordneteBenutzer.Add(New ADUser(memberEntry))
                End If
            Next

        End If
    End Sub

    Public Function AddUser(user As DirectoryEntry) As Boolean
        Dim result As Boolean = False

        If Not Entry Is Nothing Then

            ' The user's objectGUID bytes become a Guid whose string form identifies the user; the
            ' group is identified by its stripped Name, not by SamName.
            Dim userid = New Guid(CType(valmetra.technik.VellaVia.GetProperty(user, "objectGUID"), Byte()))
            result = valmetra.technik.VellaVia.AddUserToGroup(userid.ToString, Name)
        End If

        Return result
    End Function

    Public Function RemoveUser(user As DirectoryEntry) As Boolean
        Dim result As Boolean = False

        If Not Entry Is Nothing Then

            ' Uses the same identification as AddUser: the user's objectGUID string and the
            ' group's Name.
            Dim userid = New Guid(CType(valmetra.technik.VellaVia.GetProperty(user, "objectGUID"), Byte()))
            result = valmetra.technik.VellaVia.RemoveUserFromGroup(userid.ToString, Name)
        End If

        Return result
    End Function
End Class

Public Class ADUser
    Private mEntry As DirectoryEntry

    Public ReadOnly Property Entry As DirectoryEntry
        Get
            Return mEntry
        End Get
    End Property

    Public Property Vorname As String = String.Empty
    Public Property Nachname As String = String.Empty
    Public Property AnzeigeName As String = String.Empty
    Public Property EMail As String = String.Empty

    ''' <summary>
    ''' Stays Guid.Empty when the entry has no objectGUID or its first value is not a byte array.
    ''' </summary>
    Public Property Id As Guid = Guid.Empty
    Public Property Active As Boolean = True

    Public Property AnmeldeName As String = String.Empty

    ''' <summary>
    ''' The entry must not be Nothing, because its Properties are read without a check; each
    ''' attribute is copied from its first value only when present with at least one value,
    ''' otherwise the property keeps its default.
    ''' </summary>
    Public Sub New(entry As DirectoryEntry)
        mEntry = entry
        If entry.Properties.Contains("sn") AndAlso entry.Properties("sn").Count > 0 Then
            Me.Nachname = entry.Properties("sn")(0)
        End If
        If entry.Properties.Contains("givenName") AndAlso entry.Properties("givenName").Count > 0 Then
            Me.Vorname = entry.Properties("givenName")(0)
        End If
        If entry.Properties.Contains("displayName") AndAlso entry.Properties("displayName").Count > 0 Then
            Me.AnzeigeName = entry.Properties("displayName")(0)
        End If
        If entry.Properties.Contains("mail") AndAlso entry.Properties("mail").Count > 0 Then
            Me.EMail = entry.Properties("mail")(0)
        End If

        If entry.Properties.Contains("objectGUID") AndAlso entry.Properties("objectGUID").Count > 0 AndAlso TypeOf entry.Properties("objectGUID")(0) Is Byte() Then
            Dim arr As Byte() = entry.Properties("objectGUID")(0)
            Me.Id = New Guid(arr)
        End If
        If entry.Properties.Contains("sAMAccountName") AndAlso entry.Properties("sAMAccountName").Count > 0 Then
            Me.AnmeldeName = entry.Properties("sAMAccountName")(0)
        End If
        If entry.Properties.Contains("userAccountControl") AndAlso entry.Properties("userAccountControl").Count > 0 AndAlso TypeOf entry.Properties("userAccountControl")(0) Is Integer Then
            Dim userAccountControl As Integer = entry.Properties("userAccountControl")(0)
            ' Bit &H2 of userAccountControl is the account-disabled flag, so 514 (512 + 2) sets
            ' Active to False while 512 leaves it True; a missing or non-Integer value also leaves
            ' Active True.
            If (userAccountControl And &H2) <> 0 Then
                Me.Active = False
            End If
        End If
    End Sub
End Class

Namespace Types

    ''' <summary>
    ''' Behaves like the root-namespace group, except that name lookup and membership changes go
    ''' through ActiveDirectoryService.
    ''' </summary>
    Public Class AdObjektschutzGruppe
        Private Entry As DirectoryEntry
        Private mName As String = String.Empty
        Private mSamName As String = String.Empty
        Private mZugeordneteBenutzer As New List(Of ADUser)

        Public Sub New()

        End Sub

        Public Sub New(entry As DirectoryEntry)
            Me.New()
            If Not entry Is Nothing Then
                If Not String.IsNullOrEmpty(entry.Name) Then
                    Me.Name = entry.Name.Replace("CN=", "")
                    Me.Name = Me.Name.Replace("cn=", "")
                    Me.Name = Me.Name.Trim()

                    Me.SamName = ActiveDirectoryService.GetProperty(entry, "sAMAccountName")
                End If
            End If

            Me.Entry = entry
        End Sub

        Public Property Name As String
            Get
                Return Me.mName
            End Get
            Set(value As String)
                Me.mName = value
            End Set
        End Property

        Public Property SamName As String
            Get
                Return Me.mSamName
            End Get
            Set(value As String)
                Me.mSamName = value
            End Set
        End Property

        Public Property ZugeordneteBenutzer As List(Of ADUser)
            Get
                Return Me.mZugeordneteBenutzer
            End Get
            Set(value As List(Of ADUser))
                Me.mZugeordneteBenutzer = value
            End Set
        End Property

        Public Sub LoadZuordnungen()
            ZugeordneteBenutzer = New List(Of ADUser)
            If Not Entry Is Nothing Then

                Dim members = Entry.Invoke("Members", Nothing)
                For Each objUser As Object In members
                    Dim memberEntry As New DirectoryEntry(objUser)
                    If Not memberEntry Is Nothing Then
                        ZugeordneteBenutzer.Add(New ADUser(memberEntry))
                    End If
                Next

            End If
        End Sub

        Public Function AddUser(user As DirectoryEntry) As Boolean
            Dim result As Boolean = False

            If Not Entry Is Nothing Then

                ' A group built without an entry returns False here; otherwise the user is passed
                ' as the string form of its objectGUID.
                Dim userid = New Guid(CType(ActiveDirectoryService.GetProperty(user, "objectGUID"), Byte()))
                result = ActiveDirectoryService.AddUserToGroup(userid.ToString, Name)
            End If

            Return result
        End Function

        Public Function RemoveUser(user As DirectoryEntry) As Boolean
            Dim result As Boolean = False

            If Not Entry Is Nothing Then

                Dim userid = New Guid(CType(ActiveDirectoryService.GetProperty(user, "objectGUID"), Byte()))
                result = ActiveDirectoryService.RemoveUserFromGroup(userid.ToString, Name)
            End If

            Return result
        End Function
    End Class

    ''' <summary>
    ''' Copies the same attributes with the same defaults as the root-namespace ADUser.
    ''' </summary>
    Public Class ADUser
        Private mEntry As DirectoryEntry

        Public ReadOnly Property Entry As DirectoryEntry
            Get
                Return mEntry
            End Get
        End Property

        Public Property Vorname As String = String.Empty
        Public Property Nachname As String = String.Empty
        Public Property AnzeigeName As String = String.Empty
        Public Property EMail As String = String.Empty

        Public Property Id As Guid = Guid.Empty
        Public Property Active As Boolean = True

        Public Property AnmeldeName As String = String.Empty

        Public Sub New(entry As DirectoryEntry)
            mEntry = entry
            If entry.Properties.Contains("sn") AndAlso entry.Properties("sn").Count > 0 Then
                Me.Nachname = entry.Properties("sn")(0)
            End If
            If entry.Properties.Contains("givenName") AndAlso entry.Properties("givenName").Count > 0 Then
                Me.Vorname = entry.Properties("givenName")(0)
            End If
            If entry.Properties.Contains("displayName") AndAlso entry.Properties("displayName").Count > 0 Then
                Me.AnzeigeName = entry.Properties("displayName")(0)
            End If
            If entry.Properties.Contains("mail") AndAlso entry.Properties("mail").Count > 0 Then
                Me.EMail = entry.Properties("mail")(0)
            End If

            If entry.Properties.Contains("objectGUID") AndAlso entry.Properties("objectGUID").Count > 0 AndAlso TypeOf entry.Properties("objectGUID")(0) Is Byte() Then
                Dim arr As Byte() = entry.Properties("objectGUID")(0)
                Me.Id = New Guid(arr)
            End If
            If entry.Properties.Contains("sAMAccountName") AndAlso entry.Properties("sAMAccountName").Count > 0 Then
                Me.AnmeldeName = entry.Properties("sAMAccountName")(0)
            End If
            If entry.Properties.Contains("userAccountControl") AndAlso entry.Properties("userAccountControl").Count > 0 AndAlso TypeOf entry.Properties("userAccountControl")(0) Is Integer Then
                Dim userAccountControl As Integer = entry.Properties("userAccountControl")(0)
                ' For example, 66050 (65536 + 512 + 2) has the &H2 bit set, so Active becomes
                ' False.
                If (userAccountControl And &H2) <> 0 Then
                    Me.Active = False
                End If
            End If
        End Sub
    End Class

End Namespace
