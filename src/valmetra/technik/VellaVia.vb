Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports VellaVia.Types
Imports System.Data.SqlClient
Imports System.Security.AccessControl
Imports Newtonsoft.Json

Namespace valmetra.technik
Public Module VellaVia
    ''' <summary>
    ''' Many failures in this module are reported through this event with a severity instead of
    ''' being thrown, so callers must subscribe to learn why a Boolean result is False.
    ''' </summary>
    Public Event Message(ByVal msg As String, ByVal type As MessageType)
    ''' <summary>
    ''' Matches the CN of the subcontainer that the lookups below search for by its literal name.
    ''' </summary>
    Public Const CONTAINERNAME_OBJEKTSCHUTZ = "Objektschutz"

    ''' <summary>
    ''' Set only by the first InitDomain call. It supplies the optional credentials for
    ''' PrincipalContext in the group membership methods.
    ''' </summary>
    Dim mDomainConnectionInfos As DomainConnectSettings = Nothing
    ''' <summary>
    ''' Filled only by ReadVellaVia when the valmetra container is found; otherwise it keeps its
    ''' last value.
    ''' </summary>
    Dim mDomainName As String = String.Empty
    ''' <summary>
    ''' Raw JSON read from the container's description attribute during the last load; it is empty
    ''' when local settings were used.
    ''' </summary>
    Dim mContainerJsonString As String = String.Empty
    ''' <summary>
    ''' Diagnostic text built during the last load: one line per container property name plus notes
    ''' about the fallback to local settings.
    ''' </summary>
    Dim mContainerPropertyResult As String = String.Empty

    Public ReadOnly Property ALNOVIOInfos As ALNOVIOEnviromentInfos
        Get
            Return mALNOVIOInfos
        End Get
    End Property

    ''' <summary>
    ''' Replaced on every load. It becomes Nothing when neither the container JSON nor the local
    ''' settings file could be read, and ReadVellaVia reports that as an unsuccessful read.
    ''' </summary>
    Private mALNOVIOInfos As ALNOVIOEnviromentInfos

    ''' <summary>
    ''' Root directory entry from which all container lookups and searches start. It stays Nothing
    ''' until InitDomain runs, and until then GetALNOVIOContainer returns Nothing.
    ''' </summary>
    Private Property Domain As DirectoryEntry

    ''' <summary>
    ''' Directory attribute of the valmetra container that carries the serialized environment infos
    ''' as JSON.
    ''' </summary>
    Const SQLDATA_PROPERTYNAME = "description"

    ''' <summary>
    ''' Binds only once: if Domain already exists, the call does nothing and the new settings are
    ''' ignored, including the stored credentials. Without settings it binds with a parameterless
    ''' DirectoryEntry.
    ''' </summary>
    Private Sub InitDomain(Optional settings As DomainConnectSettings = Nothing)
        If Domain Is Nothing Then
            mDomainConnectionInfos = settings
            If Not settings Is Nothing Then
                If String.IsNullOrEmpty(settings.DomainPath) Then
                    Domain = New DirectoryEntry(settings.DomainPath)
                ElseIf String.IsNullOrEmpty(settings.UserName) Then
                    Domain = New DirectoryEntry(settings.DomainPath)
                Else
                    Domain = New DirectoryEntry(settings.DomainPath, settings.UserName, settings.Password)
                End If
            Else
                Domain = New DirectoryEntry
            End If
        End If
    End Sub

    Public ReadOnly Property DomainName As String
        Get
            Return mDomainName
        End Get
    End Property

    ''' <summary>
    ''' The returned flags record how far the read got. When the machine is not domain-joined, none
    ''' of the steps run and no flag is set. A missing valmetra container falls back to the local
    ''' settings file.
    ''' </summary>
    Public Function ReadVellaVia(Optional ByVal forceLocalSettings As Boolean = False, Optional ByVal settings As DomainConnectSettings = Nothing) As ReadDomainResult
        Dim result As New ReadDomainResult

        'Init joined domainEnviroment
        If CheckDomain() Then
            result.IsInDomainEnviroment = True
            InitDomain(settings)
            result.DomainEntryInitDone = Domain IsNot Nothing

            'Get the valmetra OU
            Dim alnovioContainer = GetALNOVIOContainer()
            If alnovioContainer IsNot Nothing Then
                result.ContainerFound = True
                ' Must run before ContainerInfoString and ContainerInspectionResult are copied,
                ' because it fills the module fields they come from.
                LoadContainerProperties(alnovioContainer, forceLocalSettings)
                result.ValmeTraContainerPath = alnovioContainer.Path
                result.ContainerInfoString = mContainerJsonString
                result.ContainerInspectionResult = mContainerPropertyResult

                'Read Domain
                mDomainName = String.Empty
                Dim ouPath = alnovioContainer.Path
                ' The prefix check ignores case, and Remove drops exactly seven characters either
                ' way.
                If ouPath.ToLower.StartsWith("ldap://") Then
                    ouPath = ouPath.Remove(0, 7)
                End If
                Dim pathParts = ouPath.Split(",")
                For Each itm In pathParts
                    If itm.ToLower.StartsWith("dc=") Then
                        mDomainName = mDomainName & itm.Remove(0, 3) & "."
                    End If
                Next
                ' Drops the trailing dot left after the last DC part; with no DC parts the name
                ' stays empty.
                If mDomainName.EndsWith(".") Then
                    mDomainName = mDomainName.TrimEnd(".")
                End If

                'Succeeded
                result.ReadSuccessful = Not ALNOVIOInfos Is Nothing
            Else
                ' Passing Nothing is allowed here only because forcing local settings keeps the
                ' container from being touched.
                LoadContainerProperties(Nothing, True)
                result.ReadSuccessful = Not ALNOVIOInfos Is Nothing
                result.TryedLocalFileConnect = True
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Writes the current ALNOVIOInfos into the container. It returns False only when the container
    ''' is not found; errors while committing are not caught here.
    ''' </summary>
    Public Function SaveVellaVia() As Boolean
        Dim result As Boolean = False

        Dim alnovioContainer = GetALNOVIOContainer()
        If alnovioContainer IsNot Nothing Then
            SaveContainerProperties(alnovioContainer)
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Asks Windows through NetGetJoinInformation whether this machine is joined to a domain. It is
    ''' True only when the call succeeds and the status is a domain join, so workgroup or unjoined
    ''' machines give False.
    ''' </summary>
    Public Function CheckDomain() As Boolean
        Dim result As Boolean
        Dim joinStatus As Win32.NetJoinStatus = Win32.NetJoinStatus.NetSetupUnknownStatus
        Dim lpNameBuffer As IntPtr = IntPtr.Zero
        Dim returnCode As Integer = Win32.NetGetJoinInformation(Nothing, lpNameBuffer, joinStatus)

        ' The API allocates the name buffer, so it is freed here before the result is evaluated,
        ' whatever the return code.
        If lpNameBuffer <> IntPtr.Zero Then
            Win32.NetApiBufferFree(lpNameBuffer)
        End If

        If returnCode = 0 Then
            If joinStatus = Win32.NetJoinStatus.NetSetupDomainName Then
                result = True
            Else
                result = False
            End If
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Ensures that the valmetra container and its Objektschutz subcontainer exist, creating them
    ''' as needed, and resets ALNOVIOInfos to a new instance. Nothing is written to the container's
    ''' description here; SaveVellaVia does that.
    ''' </summary>
    Public Function InstallDomain(Optional ByVal settings As DomainConnectSettings = Nothing) As Boolean
        Dim result As Boolean

        'Check
        If CheckDomain() Then
            RaiseEvent Message(String.Format("Windows Domäne gefunden. [{0}]", Environment.UserDomainName), MessageType.Info)

            'Init
            If Not settings Is Nothing Then RaiseEvent Message(String.Format("Verbindung wird hergestellt zu: {0}", settings.DomainPath), MessageType.Info)
            InitDomain(settings)

            'Get valmetra OU
            Dim alnovioContainer As DirectoryEntry = GetALNOVIOContainer()
            If alnovioContainer Is Nothing Then
                RaiseEvent Message("Der valmetra Domänen Container konnte nicht gefunden werden, es wird nun einer angelegt.", MessageType.Info)
                'Setup Container
                alnovioContainer = CreateValmetraContainer()
                If alnovioContainer Is Nothing Then
                    RaiseEvent Message("Domäneneinrichtung wird abgebrochen. Der valmetra-Container konnte nicht gefunden werden!", MessageType.Critical)
                    Return False
                End If
            Else
                RaiseEvent Message("Der valmetra Domänen-Container wurde gefunden.", MessageType.Info)
            End If

            'Create ObjektschutzContainer
            If Not alnovioContainer Is Nothing Then
                alnovioContainer = CreateValmetraObjektschutzContainer()
                If alnovioContainer Is Nothing Then
                    RaiseEvent Message("Domäneneinrichtung wird abgebrochen. Der Objektschutz-Container konnte nicht erstellt werden!", MessageType.Critical)
                    Return False
                Else
                    RaiseEvent Message("Der valmetra Objektschutz-Container wurde gefunden.", MessageType.Info)
                End If
            End If

            ' Reached only after both containers exist; it replaces any previously loaded infos.
            mALNOVIOInfos = New ALNOVIOEnviromentInfos

            'Succeed
            result = True
        Else
            RaiseEvent Message("Operation abgebrochen. Das System oder der ausführende Benutzer sind nicht Mitglied einer Windowsdomäne!", MessageType.Critical)
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Collects only those direct children of the Objektschutz container whose schema class is
    ''' group; with no container the list is empty. Assignments are loaded per group only after the
    ''' whole list is built.
    ''' </summary>
    Public Function ListObjektschutzGruppen(loadZuordnungen As Boolean) As List(Of AdObjektschutzGruppe)
        Dim result As New List(Of AdObjektschutzGruppe)
        Dim container As DirectoryEntry = GetALNOVIOObjektschutzContainer()

        If container IsNot Nothing Then
            For Each itm As DirectoryEntry In container.Children
                If itm.SchemaClassName = "group" Then result.Add(New AdObjektschutzGruppe(itm))
            Next
        Else
            RaiseEvent Message("Die Objektschutzgruppen konnten nicht ausgelesen werden, da der Container nicht gefunden wurde.", MessageType.Critical)
        End If

        If loadZuordnungen = True Then
            For Each itm As AdObjektschutzGruppe In result
                itm.LoadZuordnungen()
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' The path is relative to Domain, so the named container must already sit directly under
    ''' CN=valmetra. An unbound Domain or a failed commit is reported and yields False.
    ''' </summary>
    Public Function AddGruppeToContainer(name As String, containerName As String) As Boolean
        Dim result As Boolean = False

        Try
            Domain.Children.Add($"CN={name},CN={containerName},CN=valmetra", "group").CommitChanges()
            result = True
        Catch ex As Exception
            RaiseEvent Message("Die Gruppe konnte nicht erstellt werden. Nachricht: " & ex.Message, MessageType.Critical)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Compares each child name with any CN= or cn= prefix stripped and removes only the first
    ''' match. Whenever the container exists, it is committed and True is returned, even if no group
    ''' matched.
    ''' </summary>
    Public Function DeleteObjektschutzAdGruppe(name As String) As Boolean
        Dim result As Boolean = False
        Try
            Dim container As DirectoryEntry = GetALNOVIOObjektschutzContainer()
            If container IsNot Nothing Then
                Dim children = container.Children
                For Each itm As DirectoryEntry In children
                    If itm.Name.Replace("CN=", String.Empty).Replace("cn=", String.Empty) = name Then

                        container.Children.Remove(itm)


                        Exit For
                    End If
                Next

                container.CommitChanges()
                result = True
            End If
        Catch ex As Exception
            RaiseEvent Message("Die Gruppe konnte nicht erstellt werden. Nachricht: " & ex.Message, MessageType.Critical)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns one entry per requested id, in input order. Each id runs its own search over all
    ''' users and compares the binary objectGUID. An id with no match, or whose search failed, keeps
    ''' a result with no entry; if several entries match, the last one wins.
    ''' </summary>
    Public Function GetAdUserById(ByVal list As List(Of Guid)) As List(Of GetObjectResult)
        Dim result As New List(Of GetObjectResult)

        For Each userId As Guid In list
            Dim tmpItem As New GetObjectResult(userId, Nothing)

            Try
                'Find user
                Dim searcher = New DirectorySearcher(Domain, "(&(objectCategory=person)(objectClass=user))", {"objectGUID"})
                ' SearchResultCollection holds unmanaged resources, hence the Using block.
                Using searchResults As SearchResultCollection = searcher.FindAll()
                    For Each searchResult As SearchResult In searchResults
                        Dim entry = searchResult.GetDirectoryEntry()
                        Dim propGuidEntry = GetProperty(entry, "objectGUID")
                        If Not propGuidEntry Is Nothing Then
                            ' objectGUID comes back as a byte array, which is turned into a Guid
                            ' so it can be compared with the requested id.
                            Dim propGuid = New Guid(CType(propGuidEntry, Byte()))

                            If propGuid = userId Then tmpItem = New GetObjectResult(userId, entry)
                        End If
                    Next
                End Using
            Catch ex As Exception
                RaiseEvent Message(String.Format("Exception @ GetObjectsById. CurrentId: '{0}'. Message: {1}", userId, ex.Message), MessageType.Warning)
            End Try

            result.Add(tmpItem)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Same scheme as GetAdUserById, but for groups. The search only loads member, so objectGUID is
    ''' read from the directory entry that each result returns.
    ''' </summary>
    Public Function GetAdGroupById(ByVal list As List(Of Guid)) As List(Of GetObjectResult)
        Dim result As New List(Of GetObjectResult)

        For Each groupId As Guid In list
            Dim tmpItem As New GetObjectResult(groupId, Nothing)

            Try
                'Find group
                Dim searcher = New DirectorySearcher(Domain, "(&(objectCategory=Group)(objectClass=group))", {"member"})
                Using searchResults As SearchResultCollection = searcher.FindAll()
                    For Each searchResult As SearchResult In searchResults
                        Dim entry = searchResult.GetDirectoryEntry()
                        Dim propGuidEntry = GetProperty(entry, "objectGUID")
                        If Not propGuidEntry Is Nothing Then
                            Dim propGuid = New Guid(CType(propGuidEntry, Byte()))
                            If propGuid = groupId Then tmpItem = New GetObjectResult(groupId, entry)
                        End If
                    Next
                End Using
            Catch ex As Exception
                RaiseEvent Message(String.Format("Exception @ GetObjectsById. CurrentId: '{0}'. Message: {1}", groupId, ex.Message), MessageType.Warning)
            End Try

            result.Add(tmpItem)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Binds a PrincipalContext to the name from GetDomainName with the stored credentials, finds
    ''' the group by name and adds the user by its Guid string. If the group is not found,
    ''' FindByIdentity returns Nothing; the resulting exception is reported and gives False.
    ''' </summary>
    Public Function AddUserToGroup(userId As String, groupName As String) As Boolean
        Dim result As Boolean = False

        Try
            Using pc = New PrincipalContext(ContextType.Domain, GetDomainName, GetDomainConnectUsername, GetDomainConnectPassword)
                Dim group = GroupPrincipal.FindByIdentity(pc, groupName)
                group.Members.Add(pc, IdentityType.Guid, userId)
                group.Save()
                result = True
            End Using
        Catch ex2 As MultipleMatchesException
            'Gruppenname nicht eindeutig, der User wurde nicht hinzugefügt
            RaiseEvent Message("Fehler beim Hinzufügen eines Benutzers zu einer Gruppe. Message: " & ex2.Message, MessageType.Warning)
        Catch ex As Exception
            RaiseEvent Message("Fehler beim Hinzufügen eines Benutzers zu einer Gruppe. Message: " & ex.Message, MessageType.Warning)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Mirrors AddUserToGroup but removes the member. Every failure, including an ambiguous group
    ''' name, lands in the single handler and returns False.
    ''' </summary>
    Public Function RemoveUserFromGroup(userId As String, groupName As String) As Boolean
        Dim result As Boolean = False

        Try
            Using pc = New PrincipalContext(ContextType.Domain, GetDomainName, GetDomainConnectUsername, GetDomainConnectPassword)
                Dim group = GroupPrincipal.FindByIdentity(pc, groupName)
                group.Members.Remove(pc, IdentityType.Guid, userId)
                group.Save()
                result = True
            End Using
        Catch ex As Exception
            RaiseEvent Message("Fehler beim Hinzufügen eines Benutzers zu einer Gruppe. Message: " & ex.Message, MessageType.Warning)
        End Try

        Return result
    End Function

    Public Function CheckALNOVIOContainer() As Boolean
        Return GetALNOVIOContainer() IsNot Nothing
    End Function

    ''' <summary>
    ''' Scans the direct children of Domain for CN=valmetra and keeps the last match if several
    ''' exist. It returns Nothing when Domain is unbound or no child matches.
    ''' </summary>
    Private Function GetALNOVIOContainer() As DirectoryEntry
        Dim result As DirectoryEntry = Nothing
        If Not Domain Is Nothing Then
            Dim entries = Domain.Children
            For Each entry As DirectoryEntry In entries
                If entry.Name = "CN=valmetra" Then
                    result = entry
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs the same scan one level lower, looking for CN=Objektschutz under the valmetra
    ''' container.
    ''' </summary>
    Private Function GetALNOVIOObjektschutzContainer() As DirectoryEntry
        Dim result As DirectoryEntry = Nothing
        Dim alnoVioCont = GetALNOVIOContainer()

        If alnoVioCont IsNot Nothing Then
            Dim entries = alnoVioCont.Children
            For Each entry As DirectoryEntry In entries
                If entry.Name = "CN=Objektschutz" Then
                    result = entry
                End If
            Next
        End If


        Return result
    End Function

    ''' <summary>
    ''' Returns on the first match rather than keeping the last one, but looks for the same child
    ''' name as GetALNOVIOObjektschutzContainer.
    ''' </summary>
    Public Function CheckALNOVIOObjektschutzContainer() As Boolean
        If CheckALNOVIOContainer() Then
            For Each itm As DirectoryEntry In GetALNOVIOContainer.Children
                If itm.Name = "CN=Objektschutz" Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Strips DC= or dc= from the root entry name, so DC=corp becomes corp; the result is empty
    ''' when Domain is unbound.
    ''' </summary>
    Private Function GetDomainName() As String
        Dim result As String = String.Empty

        If Not Domain Is Nothing Then
            result = Domain.Name.Replace("DC=", String.Empty)
            result = result.Replace("dc=", String.Empty)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Creates the container directly under Domain; failures are reported as warnings rather than
    ''' thrown.
    ''' </summary>
    Private Function CreateValmetraContainer() As DirectoryEntry
        Dim result As DirectoryEntry = Nothing

        Try
            result = Domain.Children.Add("CN=valmetra", "container")
            result.CommitChanges()
        Catch ex As Exception
            RaiseEvent Message("Der LDAP Container valmetra konnte nicht angelegt werden. Nachricht: " & ex.Message, MessageType.Warning)
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Returns the existing Objektschutz container when present. Otherwise it creates one under the
    ''' valmetra container, or returns Nothing when that container is missing.
    ''' </summary>
    Private Function CreateValmetraObjektschutzContainer() As DirectoryEntry
        Dim result As DirectoryEntry = Nothing

        If Not CheckALNOVIOObjektschutzContainer() Then
            result = GetALNOVIOContainer()
            If Not result Is Nothing Then
                result = result.Children.Add("CN=Objektschutz", "container")
                result.CommitChanges()
            End If
        Else
            result = GetALNOVIOObjektschutzContainer()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Starts from a fresh ALNOVIOInfos and empty diagnostics. Unless local settings are forced, it
    ''' reads the description attribute and deserializes it; if that is empty or local settings are
    ''' forced, it falls back to the settings file, and any load failure leaves ALNOVIOInfos as
    ''' Nothing. The container must not be Nothing when local settings are not forced.
    ''' </summary>
    Private Sub LoadContainerProperties(ByRef container As DirectoryEntry, forceLocalSettings As Boolean)
        Dim propertyString As String = String.Empty
        mALNOVIOInfos = New ALNOVIOEnviromentInfos
        mContainerPropertyResult = String.Empty

        If forceLocalSettings = False Then
            'Container nullptr
            If Not container.Properties Is Nothing AndAlso Not container.Properties.PropertyNames Is Nothing Then
                'Load container properties
                For Each name As String In container.Properties.PropertyNames
                    ' Every property name is logged, not just the one that is used.
                    mContainerPropertyResult &= "  [P]" & name & vbNewLine
                    If name = SQLDATA_PROPERTYNAME Then
                        If Not container.Properties(name) Is Nothing Then
                            propertyString = container.Properties(name).Value
                        End If
                    End If
                Next
            Else
                mContainerPropertyResult &= $"Unable to access [container.Properties]" & vbNewLine
            End If
        End If

        If Not String.IsNullOrEmpty(propertyString) And forceLocalSettings = False Then
            'Serialisierte Infos vorhanden
            mALNOVIOInfos = JsonConvert.DeserializeObject(Of ALNOVIOEnviromentInfos)(propertyString)
        Else
            'Suchen nach JSON Config
            mContainerPropertyResult &= $"Container JSON Property not found, loading settings.json" & vbNewLine

            ' The empty string is passed straight to Load; the file actually used is logged below
            ' from CurrentFileName.
            Dim localSettings As New ALNOVIOSettings
            Try
                If localSettings.Load("") Then
                    'ALNOVIO Settings in ALNOVIOEnviromentInfos übergeben
                    mALNOVIOInfos.SqlServer_Host = localSettings.SqlHost
                    mALNOVIOInfos.SqlServer_Instance = localSettings.SqlInstance
                    mALNOVIOInfos.SqlServer_Username = localSettings.SqlUser
                    ' Only the password goes through XDecrypt before it is stored.
                    mALNOVIOInfos.SqlServer_Password = XDecrypt(localSettings.SqlPassword)

                    mALNOVIOInfos.ApiUrlExternal = localSettings.ApiUrlExternal
                    mALNOVIOInfos.ApiUrlInternal = localSettings.ApiUrlInternal
                    mALNOVIOInfos.NotificationServerExternal = localSettings.NotificationServerExternal
                    mALNOVIOInfos.NotificationServerInternal = localSettings.NotificationServerInternal
                Else
                    mALNOVIOInfos = Nothing
                End If

            Catch ex As Exception
                mALNOVIOInfos = Nothing
            End Try

            mContainerPropertyResult &= "ALNOVIOSettings.Filename: " & localSettings.CurrentFileName & vbNewLine
        End If

        ' Stays empty when the settings file was used, so callers can tell which source was read.
        mContainerJsonString = propertyString
    End Sub

    ''' <summary>
    ''' Serializes the whole ALNOVIOInfos object into the description attribute, replacing the first
    ''' value if one exists, then commits.
    ''' </summary>
    Private Sub SaveContainerProperties(ByRef container As DirectoryEntry)
        Dim infoString As String = JsonConvert.SerializeObject(ALNOVIOInfos)
        SetADProperty(container, SQLDATA_PROPERTYNAME, infoString)
        container.CommitChanges()
    End Sub

    ''' <summary>
    ''' Resets the infos to a new default instance without touching the directory.
    ''' </summary>
    Public Sub InitEnviroment()
        mALNOVIOInfos = New ALNOVIOEnviromentInfos
    End Sub

#Region " AD Tools "
    ''' <summary>
    ''' Replaces the first value of an existing attribute or adds a new one; a Nothing value leaves
    ''' the entry unchanged.
    ''' </summary>
    Private Sub SetADProperty(ByVal entry As DirectoryEntry, ByVal propName As String, ByVal value As String)
        If Not value Is Nothing Then
            If entry.Properties.Contains(propName) Then
                entry.Properties(propName)(0) = value
            Else
                entry.Properties(propName).Add(value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first value of a multi-valued attribute, or Nothing when the attribute is absent
    ''' or empty.
    ''' </summary>
    Public Function GetProperty(obj As DirectoryEntry, propertyName As String) As Object
        Dim result As Object = Nothing

        If obj.Properties.Contains(propertyName) Then
            If obj.Properties(propertyName).Count > 0 Then
                result = obj.Properties(propertyName)(0)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when InitDomain got no settings, and PrincipalContext then uses the
    ''' credentials of the current process.
    ''' </summary>
    Private Function GetDomainConnectUsername() As String
        If Not mDomainConnectionInfos Is Nothing Then
            Return mDomainConnectionInfos.UserName
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Follows the same rule as GetDomainConnectUsername for the password.
    ''' </summary>
    Private Function GetDomainConnectPassword() As String
        If Not mDomainConnectionInfos Is Nothing Then
            Return mDomainConnectionInfos.Password
        Else
            Return Nothing
        End If
    End Function
#End Region

    ''' <summary>
    ''' Splits the input into three-digit groups and turns each group's number n into the character
    ''' with code n / 2.5 - 23. The output is filled starting from the last group, so a six-digit
    ''' input yields the character from digits 4-6 first and the one from digits 1-3 second. Empty
    ''' input, or a length not divisible by three, returns an empty string.
    ''' </summary>
    Private Function XDecrypt(ByVal pwd As String) As String
        Dim ResultKey As String
        Dim StrLen As Long
        Dim i As Long, dx As Long
        Dim lPos As Long, lChar As Long
        ResultKey = String.Empty

        Try
            If pwd = "" Then
                XDecrypt = ResultKey : Exit Function
            End If

            StrLen = Len(pwd)
            If StrLen Mod 3 > 0 Then
                XDecrypt = ResultKey : Exit Function
            End If

            lPos = StrLen / 3
            ' The spaces are placeholders that Mid$ overwrites one position at a time.
            For i = 1 To lPos
                ResultKey = ResultKey & " "
            Next

            dx = 1
            For i = lPos To 1 Step -1
                ' lPos counts down with the loop, so it selects groups from the end while dx fills
                ' positions from the start.
                lChar = CLng(Mid$(pwd, lPos * 3 - 2, 3))
                Mid$(ResultKey, dx, 1) = Chr(lChar / 2.5 - 23)

                dx = dx + 1 : lPos = lPos - 1
            Next

        Catch
        End Try

        ' Any error during conversion is swallowed, and the string built so far is returned, with
        ' unfilled positions still spaces.
        XDecrypt = ResultKey
    End Function

    'ReadDB
    '@params: dataReader, tableFieldName
    Public Function GetFieldValue(dataReader As IDataReader, fieldName As String) As Object
        Dim result As Object = Nothing

        Try
            ' GetOrdinal throws for an unknown field name, and that exception is passed on to the
            ' caller; a DBNull value becomes Nothing.
            Dim columnIndex As Integer = dataReader.GetOrdinal(fieldName)
            If Not dataReader.IsDBNull(columnIndex) Then
                result = dataReader.GetValue(columnIndex)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Severity sent with each Message event, from plain progress (Info) to failures (Warning,
    ''' Critical).
    ''' </summary>
    Public Enum MessageType As Integer
        Info = 0
        Warning = 1
        Critical = 2
    End Enum
End Module
End Namespace
