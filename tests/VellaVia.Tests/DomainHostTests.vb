' Domain membership and the connection test, against the domain host that stubs/domain-host.sh starts.
Public Class DomainHostTests

    <Fact>
    Public Sub CheckDomainIsTrueOnTheMemberMachine()
        ' Each assertion goes through one of the two modules, so both must report this machine as
        ' a domain member.
        Assert.True(ActiveDirectoryService.CheckDomain())
        Assert.True(valmetra.technik.VellaVia.CheckDomain())
    End Sub

    <Fact>
    Public Sub TestConnectionSucceedsWithTheHostsSettings()
        ' Settings and RootSettings carry the same environment values, so both settings types must
        ' connect with them.
        Assert.True(Settings().TestConnection().ConnectionOk)
        Assert.True(RootSettings().TestConnection().ConnectionOk)
    End Sub

    <Fact>
    Public Sub TestConnectionFailsWithAWrongPassword()
        Dim typed = Settings()
        ' Appending one character makes only the password wrong, and a failed result must still
        ' carry an error text.
        typed.Password &= "x"
        Dim typedResult = typed.TestConnection()
        Assert.False(typedResult.ConnectionOk)
        Assert.NotEmpty(typedResult.ErrorMessage)

        Dim root = RootSettings()
        root.Password &= "x"
        Dim rootResult = root.TestConnection()
        Assert.False(rootResult.ConnectionOk)
        Assert.NotEmpty(rootResult.ErrorMessage)
    End Sub

End Class
