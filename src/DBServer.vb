' Lists the database names on a SQL Server instance. The constructor connects to the master
' database, copies every row of sys.databases into the DBNames table of a DataSet held in a field,
' and closes the connection. getDBList then reads only that table, so the names reflect the server
' at construction time.
Imports System.Data.SqlClient

Public Class DBServer
    Dim DS As New DataSet

    Sub New(serverName As String, Optional login As String = "", Optional password As String = "")
        Dim cn As New SqlConnection
        Dim strQuery As String = "SELECT name AS DBName FROM master.sys.databases"
        Dim DA As New SqlDataAdapter

        ' An empty server name falls back to the local SQLEXPRESS named instance.
        If serverName = "" Then
            serverName = "localhost\SQLEXPRESS"
        End If

        ' Each value goes in through the builder, which quotes it, so a semicolon or equals sign
        ' in it stays part of that value.
        Dim settings As New Common.DbConnectionStringBuilder From {{"Data Source", serverName}, {"Initial Catalog", "master"}}
        'If login is empty, we'll assume integrated security
        If login = "" Then
            settings.Add("Integrated Security", True)
        Else
            settings.Add("User ID", login)
            settings.Add("Password", password)
        End If
        cn.ConnectionString = settings.ConnectionString

        DA.SelectCommand = New SqlCommand(strQuery)
        DA.SelectCommand.Connection = cn

        Try
            cn.Open()
            If cn.State = ConnectionState.Open Then
                DA.Fill(DS, "DBNames")
            End If
        Catch ex As Exception
            ' Any failure while opening or filling comes out as one ApplicationException that
            ' keeps the original message.
            Throw New ApplicationException("Failed to open connection to SQL Server instance: check the spelling of the server name. " & ex.Message)
        Finally
            ' Closing in Finally releases the connection whether or not Fill succeeded, and the
            ' filled DataSet stays readable afterwards.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try

    End Sub

    Public Function getDBList()
        Dim dblist As New List(Of String)
        Dim i As Integer

        If DS.Tables("DBNames").Rows.Count > 0 Then
            For i = 0 To DS.Tables("DBNames").Rows.Count - 1
                dblist.Add(DS.Tables("DBNames").Rows(i).Item("DBName"))
            Next
        End If
        Return dblist

    End Function


End Class
