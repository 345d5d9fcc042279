''' <summary>
''' The one connection string of the open project database, shared by the business objects.
''' </summary>
Public Class AccessConnection
    Public Shared cnString As String
    Public Shared dbType As String

    ''' <summary>
    ''' Builds the connection string as DBServer does and opens it once, so that a wrong server or
    ''' database name fails here.
    ''' </summary>
    Public Shared Sub Init(DBName As String, dbType As String, server As String, login As String, password As String)
        If server = "" Then
            server = "localhost\SQLEXPRESS"
        End If
        Dim settings As New DbConnectionStringBuilder From {{"Data Source", server}, {"Initial Catalog", DBName}}
        If login = "" Then
            settings.Add("Integrated Security", True)
        Else
            settings.Add("User ID", login)
            settings.Add("Password", password)
        End If
        cnString = settings.ConnectionString
        AccessConnection.dbType = dbType
        Using cn As New SqlConnection(cnString)
            cn.Open()
        End Using
    End Sub

    ''' <summary>
    ''' True where there is no Login table; else True only when the current login is listed with
    ''' WritePermission set.
    ''' </summary>
    Public Shared Function GetWritePermission(dbType As String) As Boolean
        If Not New DataRecord(cnString).TableExists("Login") Then Return True
        Dim permission = DataRecord.Scalar(cnString, "SELECT WritePermission FROM Login WHERE LoginName = @p0", CurrentLogin(cnString))
        Return CBool(If(permission, False))
    End Function

    ''' <summary>
    ''' The connection's User ID, or the user's own name under integrated security.
    ''' </summary>
    Friend Shared Function CurrentLogin(cnString As String) As String
        Dim settings As New DbConnectionStringBuilder With {.ConnectionString = cnString}
        Return If(settings.ContainsKey("User ID"), CStr(settings("User ID")), Environment.UserName)
    End Function
End Class
