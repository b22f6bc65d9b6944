' The README's example: calls the library against a domain, with the DomainPath, UserName and
' Password that stubs/domain-host.sh prints as its three arguments.
Module Program

    ''' <summary>
    ''' Expects the three arguments that stubs/domain-host.sh prints, in that order; with fewer,
    ''' args(0) to args(2) throw before anything reaches the domain.
    ''' </summary>
    Sub Main(args As String())
        Dim settings As New Types.DomainConnectSettings With {.DomainPath = args(0), .UserName = args(1), .Password = args(2)}
        ' Each message the service raises is printed indented with its type, so the log lines
        ' appear between the result lines below.
        AddHandler ActiveDirectoryService.Message, Sub(msg, type) Console.WriteLine($"  [{type}] {msg}")

        ' The result is only printed, so a failed connection does not stop the steps that follow.
        Dim connection = settings.TestConnection()
        Console.WriteLine($"TestConnection: {connection.ConnectionOk} {connection.ErrorMessage}")
        Console.WriteLine($"InstallDomain: {ActiveDirectoryService.InstallDomain(settings)}")

        ' InitEnviroment runs before the two values are set, and SaveVellaVia then writes
        ' ALNOVIOInfos with them.
        ActiveDirectoryService.InitEnviroment()
        ActiveDirectoryService.ALNOVIOInfos.SqlServer_Host = "sql01.vella.test"
        ActiveDirectoryService.ALNOVIOInfos.ApiUrlExternal = "https://api.vella.test"
        Console.WriteLine($"SaveVellaVia: {ActiveDirectoryService.SaveVellaVia()}")

        ' ReadVellaVia fills ALNOVIOInfos and DomainName again, so the line after it shows what
        ' came back from the domain, not the assignments above.
        Dim read = ActiveDirectoryService.ReadVellaVia(settings)
        Console.WriteLine($"ReadVellaVia: {read.ReadSuccessful} {read.ValmeTraContainerPath}")
        Console.WriteLine($"  SQL host {ActiveDirectoryService.ALNOVIOInfos.SqlServer_Host}, API {ActiveDirectoryService.ALNOVIOInfos.ApiUrlExternal}, domain {ActiveDirectoryService.DomainName}")

        ' The time of day makes the names unique between runs, e.g. at 14:05:09 the group is
        ' "Lager140509" and the user "pfoertner140509"; two runs within one second reuse them.
        Dim suffix = DateTime.Now.ToString("HHmmss")
        Dim groupName = "Lager" & suffix
        Console.WriteLine($"AddItemToContainer {groupName}: {ActiveDirectoryService.AddItemToContainer(groupName, ActiveDirectoryService.CONTAINERNAME_OBJEKTSCHUTZ, ActiveDirectoryService.AdItemType.Sicherheitsgruppe)}")
        Dim userId = ActiveDirectoryService.CreateUser("pfoertner" & suffix, "Tor.Wache2026", "Paul Pförtner")
        Console.WriteLine($"CreateUser pfoertner{suffix}: {userId}")

        ' One id gives one result, taken at index 0; its ResultObject is the user that AddUser
        ' gets.
        Dim user = ActiveDirectoryService.GetAdUserById(New List(Of Guid) From {userId})(0).ResultObject
        ' Find gives Nothing when no listed group has that name.
        Dim group = ActiveDirectoryService.ListObjektschutzGruppen(False).Find(Function(g) g.Name = groupName)
        Console.WriteLine($"AddUser: {group.AddUser(user)}")

        Console.WriteLine("ListObjektschutzGruppen:")
        For Each gruppe As Types.AdObjektschutzGruppe In ActiveDirectoryService.ListObjektschutzGruppen(True)
            Console.WriteLine($"  {gruppe.Name} ({gruppe.SamName})")
            For Each benutzer As Types.ADUser In gruppe.ZugeordneteBenutzer
                Console.WriteLine($"    {benutzer.AnmeldeName}: {benutzer.AnzeigeName}, active {benutzer.Active}, id {benutzer.Id}")
            Next
        Next
    End Sub

End Module
