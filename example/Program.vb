''' <summary>
''' Uses OCDb.BO as a program that shows a project would. Arguments: the server (default
''' localhost\SQLEXPRESS) and the project database (default OCDbExample), made where it is missing.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim server As String = If(args.Length > 0, args(0), "localhost\SQLEXPRESS")
        Dim DBName As String = If(args.Length > 1, args(1), "OCDbExample")

        ' A new project database: CREATE DATABASE on master, then the project's script on it.
        Dim isNew As Boolean = Not New DBServer(server).getDBList().Contains(DBName)
        ' isNew guards both the database script and the sample records below, so a second run
        ' against the same database only opens, upgrades and lists it.
        If isNew Then
            ' CREATE DATABASE goes through master because a connection to DBName cannot be opened
            ' before the database exists.
            Run(server, "master", "CREATE DATABASE " & DBName)
            ' The project's tables come from ProjectDatabase.sql next to the program, sent as one
            ' command on the new database.
            Run(server, DBName, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "ProjectDatabase.sql")))
        End If
        Dim databases As List(Of String) = New DBServer(server).getDBList()
        Console.WriteLine("Databases on " & server & ": " & String.Join(", ", databases))

        Dim opened As New Project(DBName, "SQLServer", server)
        Console.WriteLine("Opened " & DBName & ", writePerm " & opened.writePerm)
        Dim upgrade As New Upgrade(opened.cnString)
        ' Any polling upgrade runs before records are created or read; the tests show the check
        ' turns False once the upgrade has been executed.
        If upgrade.PollingUpgradeRequired Then upgrade.PollingUpgradeExecute()

        If isNew Then
            Dim whole As Entity = Create(opened.cnString, "Capability", "1", "Run the plant")
            Dim part As Entity = Create(opened.cnString, "Capability", "1.1", "Start the pumps")
            Dim pressure As Entity = Create(opened.cnString, "Information", "1", "Pump pressure")
            ' ComprisedByParent puts the part under the whole, which the Comprises loop below
            ' prints; the IDs are there only because Create already called CreateRecord.
            part.ComprisedByParent(whole.properties("ID"))
            part.CreateLink("Input", pressure.properties("ID"))
        End If

        For Each capability As Entity In New ListEntity("Capability", opened.cnString)
            Console.WriteLine(capability.properties("Number") & " " & capability.properties("Name"))
            For Each child As Entity In capability.GetChildren("Comprises")
                Console.WriteLine("  comprises " & child.properties("Number") & " " & child.properties("Name"))
            Next
            For Each input As String() In capability.GetRelatedItems("Input")
                Console.WriteLine("  input " & input(1) & " " & input(2))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the Entity from entityType, Number and Name and writes it at once, so the caller gets
    ''' a record that already has its ID.
    ''' </summary>
    Function Create(cnString As String, entityType As String, number As String, name As String) As Entity
        Dim created As New Entity(New Dictionary(Of String, Object) From {{"entityType", entityType}, {"Number", number}, {"Name", name}}, cnString)
        created.CreateRecord()
        Return created
    End Function

    Sub Run(server As String, DBName As String, sql As String)
        Dim settings As New System.Data.Common.DbConnectionStringBuilder From {{"Data Source", server}, {"Initial Catalog", DBName}, {"Integrated Security", True}}
        Using cn As New SqlConnection(settings.ConnectionString)
            cn.Open()
            Call New SqlCommand(sql, cn).ExecuteNonQuery()
        End Using
    End Sub
End Module
