''' <summary>
''' Checks the server list, opening a project and the upgrades. DBServer is expected to list master
''' first and then each database, with or without a login whose password holds a semicolon, and to
''' throw ApplicationException for an unknown instance. A Project carries its catalog in cnString,
''' may write before any Login table exists, and throws for a missing database. After the upgrades,
''' the class version starts at 0 and only the login current at upgrade time may write.
''' </summary>
Public Class DatabaseTests
    <Fact>
    Sub DBServerListsMasterAndEachDatabase()
        Dim listed As String = MakeServer("LIST")
        MakeDatabase(listed, "Alpha")
        MakeDatabase(listed, "Beta")

        Assert.Equal({"master", "Alpha", "Beta"}, CType(New DBServer(listed).getDBList(), List(Of String)))
        Assert.Equal({"master", "Alpha", "Beta"}, CType(New DBServer(listed, "sa", "pass;word").getDBList(), List(Of String)))
        Dim ex = Assert.Throws(Of ApplicationException)(Function() New DBServer("localhost\MISSPELT"))
        Assert.StartsWith("Failed to open connection to SQL Server instance", ex.Message)
    End Sub

    <Fact>
    Sub ProjectOpensADatabase()
        Dim opened As Project = NewProject(False)

        Assert.Contains("Initial Catalog=" & opened.DBName, opened.cnString)
        Assert.True(opened.writePerm)
        Assert.True(New Project(opened.DBName, "SQLServer", Server, "sa", "pass;word").writePerm)
        Assert.Throws(Of Exception)(Function() New Project("NoSuchProject", "SQLServer", Server))
    End Sub

    <Fact>
    Sub UpgradesMakeClassVersionAndLogin()
        Dim opened As Project = NewProject(False)
        Dim upgrade As New Upgrade(opened.cnString)

        Assert.True(upgrade.PollingUpgradeRequired)
        Assert.True(upgrade.PollingUpgradeExecute())
        Assert.False(upgrade.PollingUpgradeRequired)
        Assert.Equal(0, New ListEntity("Capability", opened.cnString).version)

        Assert.True(upgrade.LoginTableUpgradeExecute())
        Assert.True(New Project(opened.DBName, "SQLServer", Server).writePerm)
        Assert.False(New Project(opened.DBName, "SQLServer", Server, "someone.else", "secret").writePerm)
    End Sub
End Class
