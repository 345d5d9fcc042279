' Describes one database the program works with and, on construction, points the shared
' AccessConnection at it. The constructor passes the name, type, server and credentials to
' AccessConnection.Init. It then reads the write permission and connection string back from
' AccessConnection, so Init must run before either read. The password is only passed on and is
' never kept in a field.
Imports OCDB.DA

Public Class Project
    Dim _DBName As String
    Dim _dbType As String
    Dim _writePerm As Boolean
    Dim _cnString As String
    Dim _login As String

    Property DBName As String
        Get
            Return _DBName
        End Get
        Set(value As String)
            _DBName = value
        End Set
    End Property

    Property dbType As String
        Get
            Return _dbType
        End Get
        Set(value As String)
            _dbType = value
        End Set
    End Property

    Property writePerm As Boolean
        Get
            Return _writePerm
        End Get
        Set(value As Boolean)
            _writePerm = value
        End Set
    End Property

    Property cnString As String
        Get
            Return _cnString
        End Get
        Set(value As String)
            _cnString = value
        End Set
    End Property

    ReadOnly Property login As String
        Get
            Return _login
        End Get
    End Property

    Sub New(DBName As String, DBType As String, Optional server As String = "", Optional login As String = "", Optional password As String = "")
        _DBName = DBName
        _dbType = DBType
        _login = login

        Try
            ' With no database name, Init is skipped, leaving writePerm False and cnString
            ' Nothing.
            If DBName IsNot Nothing Then
                AccessConnection.Init(_DBName, _dbType, server, login, password)
                writePerm = OCDB.DA.AccessConnection.GetWritePermission(DBType)
                _cnString = OCDB.DA.AccessConnection.cnString
            End If
        Catch ex As Exception
            ' Only the message of the caught exception is carried into the new one.
            Throw New Exception(ex.Message)
        End Try
    End Sub

End Class
