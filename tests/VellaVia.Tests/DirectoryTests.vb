Imports System.DirectoryServices

' The container, settings, group and user jobs of both modules, against the domain host that
' stubs/domain-host.sh starts. Each test sets the domain up first, so none needs another's objects.
Public Class DirectoryTests

    ''' <summary>
    ''' Messages of both modules land in this one list, and the tests check them by their exact
    ''' text.
    ''' </summary>
    Private ReadOnly mMessages As New List(Of String)

    Public Sub New()
        AddHandler ActiveDirectoryService.Message, Sub(msg, type) mMessages.Add(msg)
        AddHandler valmetra.technik.VellaVia.Message, Sub(msg, type) mMessages.Add(msg)
    End Sub

    <Fact>
    Public Sub InstallDomainCreatesTheContainersAndThenFindsThem()
        Install()
        Assert.Contains(mMessages, Function(m) m.StartsWith("Windows Domäne gefunden."))
        mMessages.Clear()
        Install()
        ' After clearing, only the second Install's messages are counted, and each found-message
        ' must come exactly twice.
        Assert.Equal(2, mMessages.Where(Function(m) m = "Der valmetra Domänen-Container wurde gefunden.").Count())
        Assert.Equal(2, mMessages.Where(Function(m) m = "Der valmetra Objektschutz-Container wurde gefunden.").Count())
    End Sub

    <Fact>
    Public Sub ContainerChecksFindTheContainers()
        Install()
        Assert.True(ActiveDirectoryService.CheckValmetraContainer())
        Assert.True(ActiveDirectoryService.CheckValmetraContainer("Objektschutz"))
        ' A container that does not exist gives False rather than an exception.
        Assert.False(ActiveDirectoryService.CheckValmetraContainer("Fehlt"))
        ' Name is the first RDN of the container's DN, so the valmetra container must sit directly
        ' in the domain's naming context.
        Assert.Equal("CN=valmetra", ActiveDirectoryService.GetValmetraDirectoryContainer().Name)
        Assert.True(valmetra.technik.VellaVia.CheckALNOVIOContainer())
        Assert.True(valmetra.technik.VellaVia.CheckALNOVIOObjektschutzContainer())
    End Sub

    <Fact>
    Public Sub SavedEnvironmentInfosAreReadBack()
        Install()
        ActiveDirectoryService.InitEnviroment()
        ActiveDirectoryService.ALNOVIOInfos.SqlServer_Host = "sql-typed"
        ActiveDirectoryService.ALNOVIOInfos.SqlServer_Username = "sa"
        ActiveDirectoryService.ALNOVIOInfos.ApiUrlExternal = "https://api.typed"
        Assert.True(ActiveDirectoryService.SaveVellaVia())
        ' InitEnviroment runs between save and read, so the values asserted below come from
        ' ReadVellaVia rather than from the assignments above, provided it resets ALNOVIOInfos.
        ActiveDirectoryService.InitEnviroment()

        Dim result = ActiveDirectoryService.ReadVellaVia(Settings())
        Assert.True(result.ContainerFound)
        Assert.True(result.ReadSuccessful)
        Assert.Equal(Settings().DomainPath.Replace("DC=vella", "CN=valmetra,DC=vella"), result.ValmeTraContainerPath)
        ' The stored info is JSON, so the saved host must show up as a key and value pair in the
        ' raw string.
        Assert.Contains("""SqlServer_Host"":""sql-typed""", result.ContainerInfoString)
        Assert.Equal("sql-typed", ActiveDirectoryService.ALNOVIOInfos.SqlServer_Host)
        Assert.Equal("sa", ActiveDirectoryService.ALNOVIOInfos.SqlServer_Username)
        Assert.Equal("https://api.typed", ActiveDirectoryService.ALNOVIOInfos.ApiUrlExternal)
        Assert.Equal("vella.test", ActiveDirectoryService.DomainName)

        ' The second module is saved and read through its own API, with False as the first
        ' argument of ReadVellaVia.
        valmetra.technik.VellaVia.InitEnviroment()
        valmetra.technik.VellaVia.ALNOVIOInfos.SqlServer_Host = "sql-root"
        valmetra.technik.VellaVia.ALNOVIOInfos.ApiUrlInternal = "https://api.root"
        Assert.True(valmetra.technik.VellaVia.SaveVellaVia())
        valmetra.technik.VellaVia.InitEnviroment()

        Dim rootResult = valmetra.technik.VellaVia.ReadVellaVia(False, RootSettings())
        Assert.True(rootResult.ContainerFound)
        Assert.True(rootResult.ReadSuccessful)
        Assert.Contains("""SqlServer_Host"":""sql-root""", rootResult.ContainerInfoString)
        Assert.Equal("sql-root", valmetra.technik.VellaVia.ALNOVIOInfos.SqlServer_Host)
        Assert.Equal("https://api.root", valmetra.technik.VellaVia.ALNOVIOInfos.ApiUrlInternal)
        Assert.Equal("vella.test", valmetra.technik.VellaVia.DomainName)
    End Sub

    <Fact>
    Public Sub LocalSettingsFileIsReadWhenForced()
        Install()
        ' The file sits next to the test assembly and is deleted in Finally, even when an assert
        ' fails, so it does not remain for later runs.
        Dim file = Path.Combine(Path.GetDirectoryName(GetType(ALNOVIOSettings).Assembly.Location), "settings.json")
        Try
            Assert.True(New ALNOVIOSettings With {.SqlHost = "sql-local", .SqlPassword = "Geheim!1"}.Save(file))
            ' With True, the values asserted below come from the local file just saved, not from
            ' the domain.
            Dim result = valmetra.technik.VellaVia.ReadVellaVia(True, RootSettings())
            Assert.True(result.ReadSuccessful)
            Assert.Equal("sql-local", valmetra.technik.VellaVia.ALNOVIOInfos.SqlServer_Host)
            Assert.Equal("Geheim!1", valmetra.technik.VellaVia.ALNOVIOInfos.SqlServer_Password)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub GroupsAreCreatedListedAndDeleted()
        Install()
        Dim typed = NewName("typed")
        Assert.True(ActiveDirectoryService.AddItemToContainer(typed, "Objektschutz", ActiveDirectoryService.AdItemType.Sicherheitsgruppe))
        ' Single fails on zero and on several matches, so the group must be listed exactly once
        ' under its name.
        Dim listed = ActiveDirectoryService.ListObjektschutzGruppen(False).Single(Function(g) g.Name = typed)
        ' SamName must come back filled from the directory, not only Name.
        Assert.NotEmpty(listed.SamName)
        Assert.True(ActiveDirectoryService.DeleteObjektschutzAdGruppe(typed))
        ' After deletion the listing must no longer hold the name.
        Assert.DoesNotContain(ActiveDirectoryService.ListObjektschutzGruppen(False), Function(g) g.Name = typed)

        Dim root = NewName("root")
        Assert.True(valmetra.technik.VellaVia.AddGruppeToContainer(root, "Objektschutz"))
        Assert.NotEmpty(valmetra.technik.VellaVia.ListObjektschutzGruppen(False).Single(Function(g) g.Name = root).SamName)
        Assert.True(valmetra.technik.VellaVia.DeleteObjektschutzAdGruppe(root))
        Assert.DoesNotContain(valmetra.technik.VellaVia.ListObjektschutzGruppen(False), Function(g) g.Name = root)
    End Sub

    <Fact>
    Public Sub AddingAGroupTwiceFailsWithAMessage()
        Install()
        Dim name = NewName("twice")
        Assert.True(ActiveDirectoryService.AddItemToContainer(name, "Objektschutz", ActiveDirectoryService.AdItemType.Sicherheitsgruppe))
        ' Adding the same name again must return False and report a message rather than throw.
        Assert.False(ActiveDirectoryService.AddItemToContainer(name, "Objektschutz", ActiveDirectoryService.AdItemType.Sicherheitsgruppe))
        Assert.Contains(mMessages, Function(m) m.StartsWith("Das Item konnte nicht erstellt werden."))
        ' Cleanup only; its result is not asserted.
        ActiveDirectoryService.DeleteObjektschutzAdGruppe(name)
    End Sub

    <Fact>
    Public Sub CreatedUserIsEnabledListedAndCanBind()
        Install()
        Dim name = NewName("user")
        Dim id = ActiveDirectoryService.CreateUser(name, "Start.Passwort1", "Anna Beispiel")
        Assert.NotEqual(Guid.Empty, id)

        ' The user is looked for by its first RDN directly in the valmetra container.
        Dim user = ActiveDirectoryService.ListUser(ActiveDirectoryService.GetValmetraDirectoryContainer()).Single(Function(u) u.Name = "CN=" & name)
        ' 66048 is 512 (normal account) plus 65536 (password never expires), with the disabled bit
        ' 2 clear, so the account is enabled.
        Assert.Equal(66048, user.Properties("userAccountControl")(0))
        Assert.Equal("Anna Beispiel", user.Properties("displayName")(0))
        Assert.Equal(id, user.Guid)

        Dim login = Settings()
        login.UserName = name & "@vella.test"
        login.Password = "Start.Passwort1"
        Assert.True(login.TestConnection().ConnectionOk)
    End Sub

    <Fact>
    Public Sub UsersAndGroupsAreFoundByTheirGuids()
        Install()
        Dim userName = NewName("byid")
        Dim userId = ActiveDirectoryService.CreateUser(userName, "Start.Passwort1", "")
        Dim groupName = NewName("byid")
        ActiveDirectoryService.AddItemToContainer(groupName, "Objektschutz", ActiveDirectoryService.AdItemType.Sicherheitsgruppe)
        ' The group's Guid is read straight from the directory entries below CN=Objektschutz, not
        ' through the lookups being tested.
        Dim objektschutz = ActiveDirectoryService.GetValmetraDirectoryContainer().Children.Cast(Of DirectoryEntry)().Single(Function(e) e.Name = "CN=Objektschutz")
        Dim groupId = objektschutz.Children.Cast(Of DirectoryEntry)().Single(Function(e) e.Name = "CN=" & groupName).Guid
        ' A fresh random Guid that no directory object has.
        Dim unknown = Guid.NewGuid()

        ' Both modules must return one result per requested id, in request order, with Nothing as
        ' ResultObject for the unknown id instead of an exception.
        For Each found In {ActiveDirectoryService.GetAdUserById(New List(Of Guid) From {userId, unknown}), valmetra.technik.VellaVia.GetAdUserById(New List(Of Guid) From {userId, unknown})}
            Assert.Equal({userId, unknown}, found.Select(Function(r) r.RequestId))
            Assert.Equal("CN=" & userName, found(0).Name)
            Assert.Equal(userId, found(0).ResultObject.Guid)
            Assert.Null(found(1).ResultObject)
        Next
        ' Here the unknown id comes first, so a result at index 0 without an object must not shift
        ' the group to another position.
        For Each found In {ActiveDirectoryService.GetAdGroupById(New List(Of Guid) From {unknown, groupId}), valmetra.technik.VellaVia.GetAdGroupById(New List(Of Guid) From {unknown, groupId})}
            Assert.Null(found(0).ResultObject)
            Assert.Equal("CN=" & groupName, found(1).Name)
            Assert.Equal(groupId, found(1).ResultObject.Guid)
        Next
        ' Only the group is removed; the user created above stays in the directory.
        ActiveDirectoryService.DeleteObjektschutzAdGruppe(groupName)
    End Sub

End Class
