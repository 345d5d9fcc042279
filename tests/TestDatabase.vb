<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes project databases on the SQL Server stand-in as a user does: CREATE DATABASE on the
''' server's master, then ProjectDatabase.sql on the new database. Project keeps its connection in
''' the shared AccessConnection, so the tests run one at a time.
''' </summary>
Module TestDatabase
    Public ReadOnly Server As String

    Sub New()
        Environment.SetEnvironmentVariable("SQLSERVER_DATA", Path.Combine(Path.GetTempPath(), "ocdb-tests-" & Guid.NewGuid().ToString("N")))
        Server = MakeServer("TESTS")
    End Sub

    Function MakeServer(instance As String) As String
        Directory.CreateDirectory(Path.Combine(Environment.GetEnvironmentVariable("SQLSERVER_DATA"), "localhost", instance))
        Return "localhost\" & instance
    End Function

    Sub MakeDatabase(serverName As String, DBName As String)
        Run(serverName, "master", "CREATE DATABASE " & DBName)
        Run(serverName, DBName, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "ProjectDatabase.sql")))
    End Sub

    Sub Run(serverName As String, DBName As String, sql As String)
        Using cn As New SqlConnection("Data Source=" & serverName & ";Initial Catalog=" & DBName & ";Integrated Security=True")
            cn.Open()
            Call New SqlCommand(sql, cn).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A new project database, opened as a Project; after the polling upgrade where asked.
    ''' </summary>
    Function NewProject(Optional polling As Boolean = True) As Project
        Dim DBName As String = "P" & Guid.NewGuid().ToString("N")
        MakeDatabase(Server, DBName)
        Dim opened As New Project(DBName, "SQLServer", Server)
        If polling Then Call New Upgrade(opened.cnString).PollingUpgradeExecute()
        Return opened
    End Function

    Function NewEntity(cnString As String, entityType As String, number As String, name As String) As Entity
        Dim created As New Entity(New Dictionary(Of String, Object) From {{"entityType", entityType}, {"Number", number}, {"Name", name}}, cnString)
        created.CreateRecord()
        Return created
    End Function

    Function LinkRows(cnString As String, linkTable As String) As Integer
        Using cn As New SqlConnection(cnString)
            cn.Open()
            Return CInt(New SqlCommand("SELECT COUNT(*) FROM " & linkTable, cn).ExecuteScalar())
        End Using
    End Function
End Module
