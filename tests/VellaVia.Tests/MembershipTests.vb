Imports System.DirectoryServices

' Group membership through both modules and both group classes, against the domain host that
' stubs/domain-host.sh starts.
Public Class MembershipTests

    ''' <summary>
    ''' Collects the text of every Message event from both modules. xUnit builds a new instance for
    ''' each test, so each test starts with an empty list.
    ''' </summary>
    Private ReadOnly mMessages As New List(Of String)

    Public Sub New()
        ' The handlers are attached before Install, so messages raised during installation are
        ' collected too.
        AddHandler ActiveDirectoryService.Message, Sub(msg, type) mMessages.Add(msg)
        AddHandler valmetra.technik.VellaVia.Message, Sub(msg, type) mMessages.Add(msg)
        Install()
    End Sub

    ''' <summary>A new user with given and family name, mail and display name, and a new group.</summary>
    Private Function NewUserAndGroup(ByRef groupName As String) As DirectoryEntry
        Dim name = NewName("member")
        ' CreateUser returns the new object's Guid. Looking the user up by that Guid gives a
        ' one-element result list, and its ResultObject is the DirectoryEntry that the rest of
        ' this setup edits.
        Dim user = ActiveDirectoryService.GetAdUserById(New List(Of Guid) From {ActiveDirectoryService.CreateUser(name, "Start.Passwort1", "Berta Muster")})(0).ResultObject
        user.Properties("givenName").Value = "Berta"
        user.Properties("sn").Value = "Muster"
        user.Properties("mail").Value = name & "@vella.test"
        ' The names and the mail address are written in one commit, so AssertMember can compare
        ' them with what the group listings report.
        user.CommitChanges()
        groupName = NewName("gruppe")
        ' The group is created as a security group in the Objektschutz container, and the tests
        ' then find it there by name through ListObjektschutzGruppen.
        Assert.True(ActiveDirectoryService.AddItemToContainer(groupName, "Objektschutz", ActiveDirectoryService.AdItemType.Sicherheitsgruppe))
        Return user
    End Function

    Private Shared Sub AssertMember(members As IEnumerable(Of Object), user As DirectoryEntry)
        ' Single throws unless exactly one member is listed. The members are late-bound Objects,
        ' so these property names must exist on both modules' member types.
        Dim member = members.Single()
        Assert.Equal("Berta", member.Vorname)
        Assert.Equal("Muster", member.Nachname)
        Assert.Equal("Berta Muster", member.AnzeigeName)
        Assert.Equal(user.Properties("mail")(0), member.EMail)
        Assert.Equal(user.Properties("sAMAccountName")(0), member.AnmeldeName)
        Assert.Equal(user.Guid, member.Id)
        Assert.True(member.Active)
    End Sub

    <Fact>
    Public Sub TypedGroupAddsListsAndRemovesAUser()
        Dim groupName As String = Nothing
        Dim user = NewUserAndGroup(groupName)
        ' Every step lists the groups again, so each check reads the directory's current state
        ' rather than an object held from an earlier call. The add goes through a listing made
        ' with False, and the members are read from a listing made with True.
        Assert.True(ActiveDirectoryService.ListObjektschutzGruppen(False).Single(Function(g) g.Name = groupName).AddUser(user))
        AssertMember(ActiveDirectoryService.ListObjektschutzGruppen(True).Single(Function(g) g.Name = groupName).ZugeordneteBenutzer, user)

        Assert.True(ActiveDirectoryService.ListObjektschutzGruppen(False).Single(Function(g) g.Name = groupName).RemoveUser(user))
        Assert.Empty(ActiveDirectoryService.ListObjektschutzGruppen(True).Single(Function(g) g.Name = groupName).ZugeordneteBenutzer)
        ActiveDirectoryService.DeleteObjektschutzAdGruppe(groupName)
    End Sub

    <Fact>
    Public Sub RootGroupAddsListsAndRemovesAUser()
        Dim groupName As String = Nothing
        Dim user = NewUserAndGroup(groupName)
        Assert.True(valmetra.technik.VellaVia.ListObjektschutzGruppen(False).Single(Function(g) g.Name = groupName).AddUser(user))
        AssertMember(valmetra.technik.VellaVia.ListObjektschutzGruppen(True).Single(Function(g) g.Name = groupName).ZugeordneteBenutzer, user)

        Assert.True(valmetra.technik.VellaVia.ListObjektschutzGruppen(False).Single(Function(g) g.Name = groupName).RemoveUser(user))
        Assert.Empty(valmetra.technik.VellaVia.ListObjektschutzGruppen(True).Single(Function(g) g.Name = groupName).ZugeordneteBenutzer)
        valmetra.technik.VellaVia.DeleteObjektschutzAdGruppe(groupName)
    End Sub

    <Fact>
    Public Sub DisabledMemberIsListedInactive()
        Dim groupName As String = Nothing
        Dim user = NewUserAndGroup(groupName)
        ' The user's account-control flags are changed and committed before the user joins the
        ' group, so both listings read the changed account.
        user.Properties("userAccountControl").Value = 66050
        user.CommitChanges()
        ' The user is addressed here by its Guid as text, and both modules' listings must show the
        ' same single member as inactive.
        Assert.True(ActiveDirectoryService.AddUserToGroup(user.Guid.ToString(), groupName))
        Assert.False(ActiveDirectoryService.ListObjektschutzGruppen(True).Single(Function(g) g.Name = groupName).ZugeordneteBenutzer.Single().Active)
        Assert.False(valmetra.technik.VellaVia.ListObjektschutzGruppen(True).Single(Function(g) g.Name = groupName).ZugeordneteBenutzer.Single().Active)
        ActiveDirectoryService.DeleteObjektschutzAdGruppe(groupName)
    End Sub

    <Fact>
    Public Sub AddingAMemberTwiceOrToAMissingGroupFailsWithAMessage()
        Dim groupName As String = Nothing
        Dim user = NewUserAndGroup(groupName)
        Dim id = user.Guid.ToString()
        Assert.True(valmetra.technik.VellaVia.AddUserToGroup(id, groupName))
        ' The user was added through the other module, so this second add must fail. That shows
        ' both modules act on the same directory group.
        Assert.False(ActiveDirectoryService.AddUserToGroup(id, groupName))

        ' The messages from setup and from the duplicate add are cleared, so only the two
        ' missing-group failures are counted.
        mMessages.Clear()
        Assert.False(ActiveDirectoryService.AddUserToGroup(id, NewName("fehlt")))
        Assert.False(valmetra.technik.VellaVia.AddUserToGroup(id, NewName("fehlt")))
        ' Each module must raise exactly one message with this prefix for its failed add.
        Assert.Equal(2, mMessages.Where(Function(m) m.StartsWith("Fehler beim Hinzufügen eines Benutzers zu einer Gruppe.")).Count())
        ActiveDirectoryService.DeleteObjektschutzAdGruppe(groupName)
    End Sub

End Class
