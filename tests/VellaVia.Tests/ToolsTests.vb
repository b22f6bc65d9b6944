' The jobs that need no directory: domain names, the local settings file and data readers.
Public Class ToolsTests

    <Fact>
    Public Sub GetFQDomainNameJoinsTheDcParts()
        ' Only a name made entirely of DC parts gives the dotted domain. A name that also has a CN
        ' part gives an empty string.
        Assert.Equal("corp.local", ActiveDirectoryService.GetFQDomainName("DC=corp,DC=local"))
        Assert.Equal("", ActiveDirectoryService.GetFQDomainName("CN=valmetra,DC=corp,DC=local"))
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndLoadedWithTheEncodedPassword()
        Dim file = Path.GetTempFileName()
        Dim saved As New ALNOVIOSettings With {.SqlHost = "sql01", .SqlUser = "sa", .SqlPassword = "AB", .ApiUrlExternal = "https://api.example"}
        Assert.True(saved.Save(file))

        Dim loaded As New ALNOVIOSettings
        Assert.True(loaded.Load(file))
        Assert.Equal("sql01", loaded.SqlHost)
        Assert.Equal("sa", loaded.SqlUser)
        Assert.Equal("https://api.example", loaded.ApiUrlExternal)
        ' The loaded password equals XEncrypt's output for the plain text that was saved, so Load
        ' keeps the encoded form and does not decode it.
        Assert.Equal("222220", loaded.SqlPassword)
        Assert.Equal(ALNOVIOSettings.XEncrypt("AB"), loaded.SqlPassword)
        ' A missing file makes Load return False instead of throwing.
        Assert.False(New ALNOVIOSettings().Load(file & ".missing"))

        ' Without a file name, both use settings.json beside the library, whatever the working directory.
        Dim workDir = Environment.CurrentDirectory
        Try
            ' The working directory is moved to the temp folder, which shows that the default file
            ' is found from the assembly's location and not from the current directory.
            Environment.CurrentDirectory = Path.GetTempPath()
            Assert.True(saved.Save())
            Assert.True(loaded.Load())
            Assert.Equal(Path.Combine(Path.GetDirectoryName(GetType(ALNOVIOSettings).Assembly.Location), "settings.json"), loaded.CurrentFileName)
        Finally
            ' Runs even when an assertion fails: it deletes the settings.json written beside the
            ' library and restores the working directory.
            IO.File.Delete(loaded.CurrentFileName)
            Environment.CurrentDirectory = workDir
        End Try
    End Sub

    <Fact>
    Public Sub GetFieldValueGivesTheValueOrNothingForDBNull()
        Dim table As New DataTable()
        table.Columns.Add("Name", GetType(String))
        table.Rows.Add("Anna")
        table.Rows.Add(DBNull.Value)
        ' The reader returns rows in table order: the first Read gives the string, and the second
        ' gives DBNull, which both modules turn into Nothing.
        Using reader = table.CreateDataReader()
            reader.Read()
            Assert.Equal("Anna", ActiveDirectoryService.GetFieldValue(reader, "Name"))
            Assert.Equal("Anna", valmetra.technik.VellaVia.GetFieldValue(reader, "Name"))
            reader.Read()
            Assert.Null(ActiveDirectoryService.GetFieldValue(reader, "Name"))
            Assert.Null(valmetra.technik.VellaVia.GetFieldValue(reader, "Name"))
        End Using
    End Sub

End Class
