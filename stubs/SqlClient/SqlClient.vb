' A stand-in for System.Data.SqlClient, not the real client: no SQL Server runs here. It declares
' only the members that OCDb calls and hands the work to SQLite through Microsoft.Data.Sqlite.
' The setting SQLSERVER_DATA (environment; default the folder sqlserver in the temp folder) holds
' the instances: server host\instance is the folder host/instance below it, and database N is the
' file N.db there. Catalog master lists them (master.sys.databases) and makes them (CREATE
' DATABASE). Logins and passwords are taken and not checked. The T-SQL that the project uses and
' SQLite lacks is translated. To run against a real SQL Server, reference the NuGet package
' System.Data.SqlClient in place of this project.
Namespace System.Data.SqlClient

    Public Class SqlConnection
        Implements IDisposable

        Friend ReadOnly Connection As New SqliteConnection
        Friend ServerFolder As String

        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Connection.State
            End Get
        End Property

        Public Sub Open()
            Dim settings As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim root As String = If(Environment.GetEnvironmentVariable("SQLSERVER_DATA"), Path.Combine(Path.GetTempPath(), "sqlserver"))
            Dim catalog As String = settings("Initial Catalog")
            ServerFolder = Path.Combine(root, CStr(settings("Data Source")).Replace("\"c, "/"c))
            If Not Directory.Exists(ServerFolder) Then
                Throw New Exception("A network-related error occurred while establishing a connection to SQL Server: the server was not found or was not accessible.")
            End If
            If catalog.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                Connection.ConnectionString = "Data Source=:memory:"
                Connection.Open()
                Dim names = {"master"}.Concat(Directory.GetFiles(ServerFolder, "*.db").Select(AddressOf Path.GetFileNameWithoutExtension).Order())
                For Each name In names
                    Dim insert As New SqlCommand("CREATE TABLE IF NOT EXISTS sys_databases (name nvarchar(128)); INSERT INTO sys_databases VALUES (@name)", Me)
                    insert.Parameters.AddWithValue("@name", name)
                    insert.ExecuteNonQuery()
                Next
            Else
                Dim file As String = Path.Combine(ServerFolder, catalog & ".db")
                If Not IO.File.Exists(file) Then
                    Throw New Exception("Cannot open database """ & catalog & """ requested by the login. The login failed.")
                End If
                Connection.ConnectionString = "Data Source=" & file
                Connection.Open()
            End If
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class SqlCommand
        Private Shared ReadOnly Translations As String(,) = {
            {"INFORMATION_SCHEMA\.TABLES", "(SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table')"},
            {"\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT"},
            {"\bvarbinary\s*\(\s*max\s*\)", "BLOB"},
            {"\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()"},
            {"\bmaster\.sys\.databases\b", "sys_databases"}}
        Private ReadOnly Command As New SqliteCommand

        Public Property CommandText As String
        Public Property Connection As SqlConnection

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, Optional connection As SqlConnection = Nothing)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return Command.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Dim created As Match = Regex.Match(CommandText, "^\s*CREATE\s+DATABASE\s+\[?(\w+)\]?\s*;?\s*$", RegexOptions.IgnoreCase)
            If created.Success Then
                Dim file As String = Path.Combine(Connection.ServerFolder, created.Groups(1).Value & ".db")
                If IO.File.Exists(file) Then Throw New Exception("Database '" & created.Groups(1).Value & "' already exists.")
                ' An empty file is an empty SQLite database.
                IO.File.Create(file).Dispose()
                Return -1
            End If
            Return Prepared().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Prepared().ExecuteScalar()
        End Function

        Friend Function ExecuteReader() As SqliteDataReader
            Return Prepared().ExecuteReader()
        End Function

        Private Function Prepared() As SqliteCommand
            Dim text As String = CommandText
            For i = 0 To Translations.GetLength(0) - 1
                text = Regex.Replace(text, Translations(i, 0), Translations(i, 1), RegexOptions.IgnoreCase)
            Next
            Command.Connection = Connection.Connection
            Command.CommandText = text
            Return Command
        End Function
    End Class

    Public Class SqlDataAdapter
        Public Property SelectCommand As SqlCommand

        Public Sub New(Optional selectCommand As SqlCommand = Nothing)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            If Not dataSet.Tables.Contains(srcTable) Then dataSet.Tables.Add(srcTable)
            Return Fill(dataSet.Tables(srcTable))
        End Function

        ''' <summary>
        ''' Opens and closes the connection where it was closed, as SQL Server's adapter does. Column
        ''' types follow the declared types, so bit reads as Boolean and int as Integer.
        ''' </summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim connection As SqlConnection = SelectCommand.Connection
            Dim opened As Boolean = connection.State <> ConnectionState.Open
            Dim count As Integer = 0
            If opened Then connection.Open()
            Try
                Using reader As SqliteDataReader = SelectCommand.ExecuteReader()
                    For i = 0 To reader.FieldCount - 1
                        If Not dataTable.Columns.Contains(reader.GetName(i)) Then
                            dataTable.Columns.Add(reader.GetName(i), ColumnType(reader.GetDataTypeName(i).ToLowerInvariant()))
                        End If
                    Next
                    Dim values(reader.FieldCount - 1) As Object
                    While reader.Read()
                        reader.GetValues(values)
                        dataTable.Rows.Add(values)
                        count += 1
                    End While
                End Using
            Finally
                If opened Then connection.Close()
            End Try
            Return count
        End Function

        Private Shared Function ColumnType(declared As String) As Type
            If declared.StartsWith("int") Then Return GetType(Integer)
            If declared = "bit" Then Return GetType(Boolean)
            If declared.Contains("char") Then Return GetType(String)
            If declared = "blob" Then Return GetType(Byte())
            Return GetType(Object)
        End Function
    End Class

End Namespace
