' The connection settings that stubs/domain-host.sh prints, taken from the environment.
' The modules keep one connection for the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module DomainHost

    Public Function Settings() As Types.DomainConnectSettings
        Return New Types.DomainConnectSettings With {
            .DomainPath = Environment.GetEnvironmentVariable("DomainPath"),
            .UserName = Environment.GetEnvironmentVariable("UserName"),
            .Password = Environment.GetEnvironmentVariable("Password")}
    End Function

    Public Function RootSettings() As DomainConnectSettings
        Dim s = Settings()
        Return New DomainConnectSettings With {.DomainPath = s.DomainPath, .UserName = s.UserName, .Password = s.Password}
    End Function

    ''' <summary>Sets the domain up through both modules, so that no test needs another's objects.</summary>
    Public Sub Install()
        Assert.True(ActiveDirectoryService.InstallDomain(Settings()))
        Assert.True(valmetra.technik.VellaVia.InstallDomain(RootSettings()))
    End Sub

    ''' <summary>A name that no other test run has used.</summary>
    Public Function NewName(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

End Module
