''' <summary>
''' The schema upgrades of a project database.
''' </summary>
Public Class SchemaData
    Private cnString As String

    Sub New(_cnString As String)
        cnString = _cnString
    End Sub

    ''' <summary>
    ''' True while the database has no ClassVersion table.
    ''' </summary>
    Public Function CheckPollingUpgradeRequired() As Boolean
        Return Not New DataRecord(cnString).TableExists("ClassVersion")
    End Function

    ''' <summary>
    ''' Makes the ClassVersion table, with version 0 for every category.
    ''' </summary>
    Public Function PollingUpgradeTemplate() As Boolean
        DataRecord.Execute(cnString, "CREATE TABLE ClassVersion (ClassName nvarchar(128) PRIMARY KEY, Version int NOT NULL)")
        For Each category In New Schema(cnString).categories
            DataRecord.Execute(cnString, "INSERT INTO ClassVersion (ClassName, Version) VALUES (@p0, 0)", category)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Makes the Login table, with the current login allowed to write.
    ''' </summary>
    Public Function LoginTableUpgrade() As Boolean
        DataRecord.Execute(cnString, "CREATE TABLE Login (LoginName nvarchar(128) PRIMARY KEY, WritePermission bit NOT NULL)")
        DataRecord.Execute(cnString, "INSERT INTO Login (LoginName, WritePermission) VALUES (@p0, 1)", AccessConnection.CurrentLogin(cnString))
        Return True
    End Function
End Class
