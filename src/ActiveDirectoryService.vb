' Manages a custom "valmetra" container in Active Directory and the settings and groups kept under
' it. Callers first run ReadVellaVia or InstallDomain; both bind the shared Domain root entry once
' through InitDomain, and every other lookup starts from that entry. The container's "description"
' attribute holds the environment settings as JSON: LoadContainerProperties fills mALNOVIOInfos
' from it, and SaveVellaVia writes it back. User, group and membership operations work under the
' Objektschutz sub-container or through AccountManagement. Most failures are reported through the
' Message event and a False or Nothing result, not an exception.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports VellaVia.Win32

Public Module ActiveDirectoryService

#Region "Fields"

    ''' <summary>
    ''' Holds the environment settings in memory. It is replaced by LoadContainerProperties,
    ''' InstallDomain and InitEnviroment, and it is written to the directory only by SaveVellaVia.
    ''' </summary>
    Private mALNOVIOInfos As ALNOVIOEnviromentInfos
    Public ReadOnly Property ALNOVIOInfos As ALNOVIOEnviromentInfos
        Get
            Return mALNOVIOInfos
        End Get
    End Property
    ''' <summary>
    ''' The root entry that every search and child lookup in this module starts from. It stays
    ''' Nothing until InitDomain runs, and after that InitDomain never replaces it.
    ''' </summary>
    Private Property Domain As DirectoryEntry
    ''' <summary>
    ''' The attribute of the valmetra container that stores the serialized settings JSON.
    ''' </summary>
    Private Const SQLDATA_PROPERTYNAME As String = "description"
    ''' <summary>
    ''' Bit flags of userAccountControl. CreateUser combines UF_DONT_EXPIRE_PASSWD Or
    ''' UF_NORMAL_ACCOUNT, which is 65536 + 512 = 66048.
    ''' </summary>
    Private Const UF_ACCOUNTDISABLE As Integer = 2
    Private Const UF_PASSWD_NOTREQD As Integer = 32
    Private Const UF_PASSWD_CANT_CHANGE As Integer = 64
    Private Const UF_NORMAL_ACCOUNT As Integer = 512
    Private Const UF_DONT_EXPIRE_PASSWD As Integer = 65536
    Private Const UF_SMARTCARD_REQUIRED As Integer = 262144
    Private Const UF_PASSWORD_EXPIRED As Integer = 8388608
    Public Const CONTAINERNAME_OBJEKTSCHUTZ As String = "Objektschutz"

#End Region

#Region "Consts"
#End Region

#Region "Methods"

    ''' <summary>
    ''' The only channel for progress and error text. Callers must subscribe to see why a method
    ''' returned False or an empty result.
    ''' </summary>
    Public Event Message(msg As String, type As MessageType)
    ''' <summary>
    ''' Binds Domain only on the first call. Later calls, even with other settings, change neither
    ''' Domain nor mDomainConnectionInfos. With no settings it binds the current domain of the
    ''' running process.
    ''' </summary>
    Private Sub InitDomain(Optional settings As Types.DomainConnectSettings = Nothing)
        If Domain Is Nothing Then
            ' The stored settings later supply the credentials that AddUserToGroup and
            ' RemoveUserFromGroup pass to PrincipalContext.
            mDomainConnectionInfos = settings
            If settings Is Nothing Then
                'Aktuelle Domäne
                Domain = New DirectoryEntry()
            ElseIf String.IsNullOrEmpty(settings.DomainPath) Then
                'Anonymer Verbindungsaufbau über einen bestimmten LDAP Pfad
                Domain = New DirectoryEntry(settings.DomainPath)
            ElseIf String.IsNullOrEmpty(settings.UserName) Then
                'Anonymer Verbindungsaufbau über einen bestimmten LDAP Pfad
                Domain = New DirectoryEntry(settings.DomainPath)
            Else 'Authentifizierung über Username & Passwort
                Domain = New DirectoryEntry(settings.DomainPath, settings.UserName, settings.Password)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Selects the LDAP schema class that GetAdItemType maps to, both for creating objects and for
    ''' filtering children by SchemaClassName.
    ''' </summary>
    Public Enum AdItemType
        Sicherheitsgruppe
        Benutzer
    End Enum
    ''' <summary>
    ''' Maps Sicherheitsgruppe to "group" and Benutzer to "user". A new enum member without a case
    ''' here throws NotImplementedException.
    ''' </summary>
    Private Function GetAdItemType(type As AdItemType) As String
        Select type
            Case AdItemType.Sicherheitsgruppe
                Return "group"
            Case AdItemType.Benutzer
                Return "user"
            Case Else
                Throw New NotImplementedException($"Für den AdItemType {type} wurde noch kein Wert angegeben!")
        End Select
    End Function

#Region "DomainInfos"

    ''' <summary>
    ''' Set only in InitDomain. It stays Nothing when InitDomain was called without settings.
    ''' </summary>
    Private mDomainConnectionInfos As Types.DomainConnectSettings = Nothing
    ''' <summary>
    ''' Filled by ReadVellaVia from the DC= parts of the container path. It stays empty until a read
    ''' finds the container.
    ''' </summary>
    Private mDomainName As String = String.Empty
    Private mContainerJsonString As String = String.Empty
    Private mContainerPropertyResult As String = String.Empty
    Public ReadOnly Property DomainName As String
        Get
            Return mDomainName
        End Get
    End Property

    ''' <summary>
    ''' Each flag in the result marks how far the read got: domain membership, binding, finding the
    ''' container, then a non-Nothing settings object. Invalid JSON in the container attribute
    ''' throws out of this method.
    ''' </summary>
    Public Function ReadVellaVia(Optional settings As Types.DomainConnectSettings = Nothing) As ReadDomainResult
        Dim result As New ReadDomainResult

        'Wenn kein Windowsdomänenmitglied verbrechen!
        If CheckDomain() Then
            result.IsInDomainEnviroment = True

            'Initialisierung der Domain
            InitDomain(settings)

            result.DomainEntryInitDone = Domain IsNot Nothing

            ' Returns Nothing if the valmetra container is not a direct child of the domain root.
            ' All flags after DomainEntryInitDone then stay at their defaults.
            Dim dirEntry As DirectoryEntry = GetValmetraDirectoryContainer()
            If dirEntry IsNot Nothing Then
                result.ContainerFound = True
                LoadContainerProperties(dirEntry)
                result.ValmeTraContainerPath = dirEntry.Path
                result.ContainerInfoString = mContainerJsonString
                result.ContainerInspectionResult = mContainerPropertyResult

                'Domänennamen ermitteln
                mDomainName = String.Empty
                Dim path As String = dirEntry.Path
                If path.ToLower.StartsWith("ldap://") Then path = path.Remove(0, 7)
                For Each cmp As String In path.Split(","c)
                    If cmp.ToLower.StartsWith("dc=") Then
                        mDomainName &= cmp.Remove(0, 3) & "."
                    End If
                Next
                If mDomainName.EndsWith(".") Then mDomainName = mDomainName.TrimEnd("."c)

                ' False when the stored JSON was the literal "null", because deserializing it
                ' leaves mALNOVIOInfos as Nothing.
                result.ReadSuccessful = ALNOVIOInfos IsNot Nothing

            End If

        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes the in-memory settings over the container's description attribute. It returns False
    ''' only when the container is missing, and a failing commit throws.
    ''' </summary>
    Public Function SaveVellaVia() As Boolean
        Dim success As Boolean = False
        Dim dirEntry As DirectoryEntry = GetValmetraDirectoryContainer()
        If dirEntry IsNot Nothing Then
            SaveContainerProperties(dirEntry)
            success = True
        End If
        Return success
    End Function

#End Region

#Region "Domain install"

    ''' <summary>
    ''' Prüft, ob das System Mitglied in einer Domäne ist.
    ''' </summary>
    Public Function CheckDomain() As Boolean

        ' NetGetJoinInformation with a Nothing server name queries the local computer. The buffer
        ' it allocates is freed right away because only the status is used.
        Dim status As NetJoinStatus = NetJoinStatus.NetSetupUnknownStatus
        Dim pBuff = IntPtr.Zero
        Dim retval = NetGetJoinInformation(Nothing, pBuff, status)
        If pBuff <> IntPtr.Zero Then NetApiBufferFree(pBuff)

        If retval = 0 Then

            ' Only a domain join counts. A workgroup or unjoined machine gives False, as does a
            ' non-zero API return code.
            If status = NetJoinStatus.NetSetupDomainName Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Brings the directory to the layout the rest of the module expects. It finds or creates the
    ''' valmetra container, then the Objektschutz sub-container, and then resets the settings to
    ''' defaults. It does not save those defaults; SaveVellaVia must follow to persist them.
    ''' </summary>
    Public Function InstallDomain(Optional settings As Types.DomainConnectSettings = Nothing) As Boolean
        'Wenn kein Windowsdomänenmitglied verbrechen!
        If CheckDomain() Then

            RaiseEvent Message($"Windows Domäne gefunden. [{Environment.UserDomainName}]", MessageType.Info)

            If settings IsNot Nothing Then
                RaiseEvent Message($"Verbindung wird hergestellt zu: {settings.DomainPath}", MessageType.Info)
            End If

            'Initialisierung der Domain
            InitDomain(settings)

            'Existiert der Valmetra-Container
            Dim dirEntry As DirectoryEntry = GetValmetraDirectoryContainer()
            ' A Nothing result here can also come from Domain failing to bind, because InitDomain
            ' itself never throws or reports.
            If dirEntry Is Nothing Then
                'Erstellung, sofern nicht vorhanden
                RaiseEvent Message("Der valmetra Domänen Container konnte nicht gefunden werden, es wird nun einer angelegt.", MessageType.Info)
                dirEntry = CreateValmetraContainer()
                If dirEntry Is Nothing Then
                    RaiseEvent Message("Domäneneinrichtung wird abgebrochen. Der valmetra-Container konnte nicht gefunden werden!", MessageType.Critical)
                    Return False
                End If
            Else
                RaiseEvent Message("Der valmetra Domänen-Container wurde gefunden.", MessageType.Info)
            End If

            'Objektschutz_Container anlegen, wenn nicht vorhanden.
            If dirEntry IsNot Nothing Then
                ' Replaces dirEntry with the Objektschutz container, which is either found or
                ' created under valmetra.
                dirEntry = CreateValmetraObjektschutzContainer()
                If dirEntry Is Nothing Then
                    RaiseEvent Message("Domäneneinrichtung wird abgebrochen. Der Objektschutz-Container konnte nicht erstellt werden!", MessageType.Critical)
                    Return False
                Else
                    ' This text is raised both when the sub-container already existed and when it
                    ' was just created.
                    RaiseEvent Message("Der valmetra Objektschutz-Container wurde gefunden.", MessageType.Info)
                End If
            End If

            'Basisinit
            mALNOVIOInfos = New ALNOVIOEnviromentInfos

            Return True
        Else
            RaiseEvent Message("Operation abgebrochen. Das System oder der ausführende Benutzer sind nicht Mitglied einer Windowsdomäne!", MessageType.Critical)
        End If

        'Wenn kein Mitglied einer Windowsdomäne
        Return False
    End Function

#End Region

#Region "LDAP Basis-Operations"

    ''' <summary>
    ''' Returns only the group children of the Objektschutz container, wrapped in
    ''' AdObjektschutzGruppe. Without the container the list is empty, a Critical message is raised,
    ''' and LoadZuordnungen has nothing to iterate.
    ''' </summary>
    Public Function ListObjektschutzGruppen(loadZuordnungen As Boolean) As List(Of Types.AdObjektschutzGruppe)
        Dim result As New List(Of Types.AdObjektschutzGruppe)
        Dim objSchutzContainer As DirectoryEntry = GetValmetraContainer(CONTAINERNAME_OBJEKTSCHUTZ)
        If objSchutzContainer IsNot Nothing Then
            For Each entry As DirectoryEntry In objSchutzContainer.Children
                If entry.SchemaClassName = GetAdItemType(AdItemType.Sicherheitsgruppe) Then
                    result.Add(New Types.AdObjektschutzGruppe(entry))
                End If
            Next
        Else
            RaiseEvent Message("Die Objektschutzgruppen konnten nicht ausgelesen werden, da der Container nicht gefunden wurde.", MessageType.Critical)
        End If

        'Zuordnungen abfragen?
        If loadZuordnungen Then
            ' Assignments are loaded in a second pass after all groups are collected, once per
            ' group.
            For Each gruppe As Types.AdObjektschutzGruppe In result
                gruppe.LoadZuordnungen()
            Next
        End If

        Return result
    End Function
    ''' <summary>
    ''' Builds the path relative to the domain root, for example
    ''' "CN=G1,CN=Objektschutz,CN=valmetra". It returns False, with a message, when the add or
    ''' commit throws, including when Domain is still Nothing.
    ''' </summary>
    Public Function AddItemToContainer(name As String, containerName As String, adItemType As AdItemType) As Boolean
        Dim success As Boolean = False
        Try
            Domain.Children.Add($"CN={name},CN={containerName},CN=valmetra", GetAdItemType(adItemType)).CommitChanges()
            success = True
        Catch ex As Exception
            RaiseEvent Message("Das Item konnte nicht erstellt werden. Nachricht: " & ex.Message, MessageType.Critical)
        End Try
        Return success
    End Function
    ''' <summary>
    ''' Removes the first child whose name, with a "CN=" or "cn=" prefix stripped, equals name
    ''' exactly, and only that one. It still commits and returns True when no child matches. It
    ''' returns False only when the container is missing or an exception occurs.
    ''' </summary>
    Public Function DeleteObjektschutzAdGruppe(name As String) As Boolean
        Dim objektschutzContainer As DirectoryEntry = Nothing

        Dim success As Boolean = False
        Try
            'entfernen aller AccessGroup-Zuordnungen
            objektschutzContainer = GetValmetraContainer(CONTAINERNAME_OBJEKTSCHUTZ)
            If objektschutzContainer IsNot Nothing Then
                For Each accessGroupEntry As DirectoryEntry In objektschutzContainer.Children
                    'get groupname:
                    If accessGroupEntry.Name.Replace("CN=", String.Empty).Replace("cn=", String.Empty) = name Then
                        objektschutzContainer.Children.Remove(accessGroupEntry)
                        Exit For
                    End If
                Next
                objektschutzContainer.CommitChanges()
                success = True
            End If

        Catch ex As Exception
            RaiseEvent Message("Die Gruppe konnte nicht erstellt werden. Nachricht: " & ex.Message, MessageType.Critical)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' For each requested Guid it runs a fresh search over all users and compares each objectGUID,
    ''' so the cost grows with ids times users. A later match overwrites an earlier one.
    ''' </summary>
    Public Function GetAdUserById(list As List(Of Guid)) As List(Of GetObjectResult)
        Dim result As New List(Of GetObjectResult)
        For Each searchId As Guid In list
            ' Starts with a Nothing entry, so an id that is not found or whose search throws still
            ' adds a result with a Nothing entry. The output list therefore keeps the input's
            ' order and count.
            Dim r = New GetObjectResult(searchId, Nothing)
            Try

                'Get User by ID
                Dim ds As New DirectorySearcher(Domain, "(&(objectCategory=person)(objectClass=user))", New String() {"objectGUID"})
                Using users = ds.FindAll() 'users are in Active Directory
                    For Each userResult As SearchResult In users
                        Dim user As DirectoryEntry = userResult.GetDirectoryEntry()
                        Dim userGUID = GetProperty(user, "objectGUID") 'get their unique GUID
                        If userGUID IsNot Nothing Then 'check that there is a GUID
                            ' objectGUID comes back as a 16-byte array, and the Guid(Byte())
                            ' constructor reads it in the same byte order as DirectoryEntry.Guid.
                            Dim id As New Guid(DirectCast(userGUID, Byte()))
                            If id = searchId Then
                                r = New GetObjectResult(searchId, user)
                            End If 'they can use this to preserve the link to your SQL record
                        End If
                    Next
                End Using

            Catch ex As Exception
                RaiseEvent Message($"Exception @ GetObjectsById. CurrentId: '{searchId}'. Message: {ex.Message}", MessageType.Warning)
            End Try
            result.Add(r)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Looks only at direct children of the given container. A Nothing container gives an empty
    ''' list.
    ''' </summary>
    Public Function ListUser(container As DirectoryEntry) As List(Of DirectoryEntry)
        Dim result As New List(Of DirectoryEntry)
        If container IsNot Nothing Then
            For Each entry As DirectoryEntry In container.Children
                If entry.SchemaClassName = "user" Then result.Add(entry)
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' Works like GetAdUserById, scanning all groups once per requested id and comparing
    ''' objectGUID.
    ''' </summary>
    Public Function GetAdGroupById(list As List(Of Guid)) As List(Of GetObjectResult)
        Dim result As New List(Of GetObjectResult)
        For Each searchId As Guid In list
            Dim r = New GetObjectResult(searchId, Nothing)
            Try

                Dim ds As New DirectorySearcher(Domain, "(&(objectCategory=Group)(objectClass=group))", New String() {"member"})
                Using groups = ds.FindAll() 'groups are in Active Directory
                    For Each groupResult As SearchResult In groups
                        Dim group As DirectoryEntry = groupResult.GetDirectoryEntry()
                        Dim groupGUID = GetProperty(group, "objectGUID") 'get their unique GUID
                        If groupGUID IsNot Nothing Then 'check that there is a GUID
                            Dim id As New Guid(DirectCast(groupGUID, Byte()))
                            If id = searchId Then
                                r = New GetObjectResult(searchId, group)
                            End If 'they can use this to preserve the link to your SQL record
                        End If
                    Next
                End Using

            Catch ex As Exception
                RaiseEvent Message($"Exception @ GetObjectsById. CurrentId: '{searchId}'. Message: {ex.Message}", MessageType.Warning)
            End Try
            result.Add(r)
        Next
        Return result
    End Function

    ''' <summary>
    ''' userId must be a Guid string because the member is added by IdentityType.Guid. When no
    ''' connect settings were given, Nothing is passed for both credentials. A group name that is
    ''' not found makes FindByIdentity return Nothing, and the resulting exception is caught so the
    ''' method returns False.
    ''' </summary>
    Public Function AddUserToGroup(userId As String, groupName As String) As Boolean
        Dim success As Boolean = False
        Try
            Using principalCtx As New PrincipalContext(ContextType.Domain, GetDomainName(), GetDomainConnectUsername(), GetDomainConnectPassword())
                ' Throws MultipleMatchesException when several groups match the name; the first
                ' Catch handles it.
                Dim adGroup As GroupPrincipal = GroupPrincipal.FindByIdentity(principalCtx, groupName)
                adGroup.Members.Add(principalCtx, IdentityType.Guid, userId)
                adGroup.Save()
                success = True
            End Using
        Catch muEx As MultipleMatchesException
            ' More than one group matches groupName, so the user was not added.
            RaiseEvent Message("Fehler beim Hinzufügen eines Benutzers zu einer Gruppe. Message: " & muEx.Message, MessageType.Warning)
        Catch ex As Exception
            RaiseEvent Message("Fehler beim Hinzufügen eines Benutzers zu einer Gruppe. Message: " & ex.Message, MessageType.Warning)
        End Try
        Return success
    End Function
    ''' <summary>
    ''' Mirrors AddUserToGroup. Any failure, including a user who is not a member, is caught and
    ''' gives False.
    ''' </summary>
    Public Function RemoveUserFromGroup(userId As String, groupName As String) As Boolean
        Dim success As Boolean = False
        Try
            Using principalCtx As New PrincipalContext(ContextType.Domain, GetDomainName(), GetDomainConnectUsername(), GetDomainConnectPassword())
                Dim adGroup As GroupPrincipal = GroupPrincipal.FindByIdentity(principalCtx, groupName)
                adGroup.Members.Remove(principalCtx, IdentityType.Guid, userId)
                adGroup.Save()
                success = True
            End Using
        Catch ex As Exception
            RaiseEvent Message("Fehler beim Hinzufügen eines Benutzers zu einer Gruppe. Message: " & ex.Message, MessageType.Warning)
        End Try
        Return success
    End Function

#End Region

    ''' <summary>
    ''' Creates an enabled user directly in the valmetra container and returns its Guid. Exceptions
    ''' are not caught. If SetPassword or the second commit fails, the object from the first commit
    ''' stays in the directory.
    ''' </summary>
    Public Function CreateUser(username As String, password As String, displayName As String) As Guid
        Dim dirEntry As DirectoryEntry = GetValmetraDirectoryContainer()
        Dim userId As Guid = Guid.Empty
        If dirEntry IsNot Nothing Then
            ' The user is created directly in the valmetra container. Guid.Empty is returned when
            ' that container does not exist.
            Dim newUser As DirectoryEntry = dirEntry.Children.Add($"CN={username}", GetAdItemType(AdItemType.Benutzer))
            newUser.Properties("samAccountName").Value = username
            ' The object must exist in the directory before its Guid can be read and SetPassword
            ' can be invoked. That is why the first CommitChanges carries only samAccountName.
            newUser.CommitChanges()
            userId = newUser.Guid
            ' The bare username is used as userPrincipalName, with no "@domain" suffix.
            newUser.Properties("userPrincipalName").Value = username
            newUser.Invoke("SetPassword", {password})
            ' A LockOutTime of 0 clears any lockout state on the new account.
            newUser.Properties("LockOutTime").Value = 0
            If Not String.IsNullOrEmpty(displayName) Then newUser.Properties("displayName").Value = displayName
            ' UF_ACCOUNTDISABLE is not set, so the account is enabled.
            newUser.Properties("userAccountControl").Value = UF_DONT_EXPIRE_PASSWD Or UF_NORMAL_ACCOUNT

            newUser.CommitChanges()
            dirEntry.Close()
            newUser.Close()
        End If
        Return userId
    End Function

    ''' <summary>
    ''' Expects input that starts with uppercase "DC=". Anything else, including lowercase "dc=",
    ''' gives an empty string. For example, "DC=corp,DC=local" strips the prefix, takes "corp," up
    ''' to the next "DC=", trims the comma, then adds "local", which yields "corp.local".
    ''' </summary>
    Public Function GetFQDomainName(input As String) As String
        Dim result As New List(Of String)
        Do While input.IndexOf("DC=") = 0
            input = input.Remove(0, 3)
            If input.IndexOf("DC=") >= 0 Then
                result.Add(input.Substring(0, input.IndexOf("DC=")).TrimEnd(","c))
                input = input.Substring(input.IndexOf("DC="))
            Else
                result.Add(input)
            End If
        Loop
        Return String.Join(".", result.ToArray)
    End Function

#End Region

#Region "Valmetra Container"

    ''' <summary>
    ''' True only after InitDomain has bound Domain and the valmetra container exists under it.
    ''' </summary>
    Public Function CheckValmetraContainer() As Boolean
        Return GetValmetraDirectoryContainer() IsNot Nothing
    End Function
    ''' <summary>
    ''' Searches only the direct children of the domain root. The name comparison is exact, so
    ''' "CN=valmetra" must match in case. When several children match, the last one wins.
    ''' </summary>
    Public Function GetValmetraDirectoryContainer() As DirectoryEntry
        Dim result As DirectoryEntry = Nothing
        ' Domain is only set by InitDomain, so this returns Nothing until ReadVellaVia or
        ' InstallDomain has run.
        If Domain IsNot Nothing Then
            Dim entries As DirectoryEntries = Domain.Children
            For Each entry As DirectoryEntry In entries
                If entry.Name = "CN=valmetra" Then result = entry
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Finds a named direct child of the valmetra container, for example "CN=Objektschutz". It
    ''' returns Nothing if either level is missing.
    ''' </summary>
    Private Function GetValmetraContainer(containerName As String) As DirectoryEntry
        Dim result As DirectoryEntry = Nothing
        Dim valmetraContainer As DirectoryEntry = GetValmetraDirectoryContainer()
        If valmetraContainer IsNot Nothing Then
            Dim entries As DirectoryEntries = valmetraContainer.Children
            For Each entry As DirectoryEntry In entries
                If entry.Name = $"CN={containerName}" Then result = entry
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Stops at the first matching child, unlike GetValmetraContainer, which keeps the last one.
    ''' </summary>
    Public Function CheckValmetraContainer(containerName As String) As Boolean
        If CheckValmetraContainer() Then
            Dim valmetraContainer As DirectoryEntry = GetValmetraDirectoryContainer()
            For Each entry As DirectoryEntry In valmetraContainer.Children
                If entry.Name = $"CN={containerName}" Then
                    Return True
                End If
            Next
        Else
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Strips both "DC=" and "dc=" from the root entry's Name and is used as the PrincipalContext
    ''' domain. It returns empty when Domain is Nothing.
    ''' </summary>
    Private Function GetDomainName() As String
        Dim result As String = String.Empty
        If Domain IsNot Nothing Then
            result = Domain.Name.Replace("DC=", String.Empty)
            result = result.Replace("dc=", String.Empty)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Creates the container directly under the domain root. On failure it still returns the entry
    ''' from Children.Add when that step succeeded, or Nothing when Add itself threw.
    ''' </summary>
    Private Function CreateValmetraContainer() As DirectoryEntry
        Dim valmetraContainer As DirectoryEntry = Nothing
        Try
            valmetraContainer = Domain.Children.Add("CN=valmetra", "container")
            valmetraContainer.CommitChanges()
        Catch ex As Exception
            RaiseEvent Message("Der LDAP Container valmetra konnte nicht angelegt werden. Nachricht: " & ex.Message, MessageType.Warning)
        End Try
        Return valmetraContainer
    End Function
    ''' <summary>
    ''' Returns the existing Objektschutz container or creates it under valmetra. When valmetra is
    ''' missing it returns Nothing, and InstallDomain treats that as an abort. Exceptions from Add
    ''' or CommitChanges are not caught here.
    ''' </summary>
    Private Function CreateValmetraObjektschutzContainer() As DirectoryEntry
        Dim objektschutzContainer As DirectoryEntry = Nothing
        If Not CheckValmetraContainer() Then
            objektschutzContainer = GetValmetraDirectoryContainer()
            If objektschutzContainer IsNot Nothing Then
                objektschutzContainer = objektschutzContainer.Children.Add($"CN={CONTAINERNAME_OBJEKTSCHUTZ}", "container")
                objektschutzContainer.CommitChanges()
            End If
        Else
            objektschutzContainer = GetValmetraContainer(CONTAINERNAME_OBJEKTSCHUTZ)
            If objektschutzContainer Is Nothing Then
                objektschutzContainer = GetValmetraDirectoryContainer()
                objektschutzContainer = objektschutzContainer.Children.Add($"CN={CONTAINERNAME_OBJEKTSCHUTZ}", "container")
                objektschutzContainer.CommitChanges()
            End If
        End If
        Return objektschutzContainer
    End Function

    ''' <summary>
    ''' Always starts from a fresh default instance, so settings from an earlier read never remain.
    ''' The raw JSON is kept in mContainerJsonString for ReadVellaVia to report.
    ''' </summary>
    Private Sub LoadContainerProperties(ByRef container As DirectoryEntry)
        mALNOVIOInfos = New ALNOVIOEnviromentInfos

        Dim propertyValue As Object = GetProperty(container, SQLDATA_PROPERTYNAME)

        Dim jsonString As String = String.Empty
        If propertyValue IsNot Nothing Then
            jsonString = propertyValue.ToString()
        End If

        ' A missing or empty attribute keeps the fresh default instance. Invalid JSON throws from
        ' DeserializeObject, and the JSON text "null" leaves mALNOVIOInfos as Nothing.
        If Not String.IsNullOrEmpty(jsonString) Then
            mALNOVIOInfos = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ALNOVIOEnviromentInfos)(jsonString)
        End If
        mContainerJsonString = jsonString
    End Sub

    ''' <summary>
    ''' Overwrites the existing description value or adds it, then commits. Any value the attribute
    ''' held before is lost.
    ''' </summary>
    Private Sub SaveContainerProperties(ByRef container As DirectoryEntry)
        ' If ALNOVIOInfos is Nothing, this serializes to the string "null", which is then
        ' written.
        Dim jsonstring As String = Newtonsoft.Json.JsonConvert.SerializeObject(ALNOVIOInfos)
        SetADProperty(container, SQLDATA_PROPERTYNAME, jsonstring)
        container.CommitChanges()
    End Sub

#End Region

    ''' <summary>
    ''' Resets the settings to defaults in memory only; SaveVellaVia must follow to write them.
    ''' </summary>
    Public Sub InitEnviroment()
        mALNOVIOInfos = New ALNOVIOEnviromentInfos
    End Sub
    ''' <summary>Fügt einem Verzeichnis einen Eintrag hinzu</summary>
    Private Sub SetADProperty(entry As DirectoryEntry, propName As String, value As String)
        If value IsNot Nothing Then
            If entry.Properties.Contains(propName) Then
                entry.Properties(propName)(0) = value
            Else
                entry.Properties(propName).Add(value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns only the first value of a possibly multi-valued attribute, and Nothing when the
    ''' attribute is absent or empty. A Nothing obj throws.
    ''' </summary>
    Public Function GetProperty(obj As DirectoryEntry, propertyName As String) As Object
        Dim result As Object = Nothing
        If obj.Properties.Contains(propertyName) AndAlso obj.Properties(propertyName).Count > 0 Then
            result = obj.Properties(propertyName)(0)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Nothing when InitDomain ran without settings. PrincipalContext then receives Nothing for the
    ''' user name.
    ''' </summary>
    Private Function GetDomainConnectUsername() As String
        If mDomainConnectionInfos IsNot Nothing Then
            Return mDomainConnectionInfos.UserName
        End If
        Return Nothing
    End Function
    Private Function GetDomainConnectPassword() As String
        If mDomainConnectionInfos IsNot Nothing Then
            Return mDomainConnectionInfos.Password
        End If
        Return Nothing
    End Function
    Private Function XDecrypt(pwd As String) As String
        Dim temp As String = String.Empty
        Try

            If pwd = "" Then Return temp

            Dim v = Len(pwd)
            If v Mod 3 > 0 Then Return temp
            Dim j = v / 3
            For i As Long = 1 To j
                temp = temp & " "
            Next
            Dim k As Long = 1
            Do While j >= 1
                Dim _byte As Long
                _byte = Mid(pwd, j * 3 - 2, 3)
                Mid(temp, k, 1) = Chr(_byte / 2.5 - 23)
                k = k + 1
                j = j - 1
            Loop
        Catch
        End Try
        Return temp
    End Function

#Region "Tools"
    ''' <summary>
    ''' Maps DBNull to Nothing and otherwise returns the raw value. An unknown field name makes
    ''' GetOrdinal throw, and that exception reaches the caller.
    ''' </summary>
    Public Function GetFieldValue(dataReader As IDataReader, fieldName As String) As Object
        'DO not change the order
        Dim result As Object = Nothing
        Try
            Dim fieldOrdinal As Integer = dataReader.GetOrdinal(fieldName)
            If Not dataReader.IsDBNull(fieldOrdinal) Then
                result = dataReader.GetValue(fieldOrdinal)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

#End Region

    ''' <summary>
    ''' Severity levels carried by the Message event. Critical marks aborted operations, and Warning
    ''' marks failed single lookups or membership changes.
    ''' </summary>
    Public Enum MessageType
        Info
        Warning
        Critical
    End Enum

End Module
