' Holds every stored Entity of one entity type, loaded through a DataRecord built from the
' connection string. The constructor fills the list at once, and GenerateList can be called again
' to reload it. Each row becomes a string dictionary tagged with the type and handed to Entity.
' The list also tracks a class version that IncrementVersion advances through the same DataRecord.
Imports OCDB.DA

Public Class ListEntity
    Inherits List(Of Entity)

    Private entityType As String
    Private _version As Integer
    Private myData As DataRecord
    Private cnString As String

    Public ReadOnly Property listType As String
        Get
            Return entityType
        End Get
    End Property

    Public Property version As Integer
        Get
            Return _version
        End Get
        Set(value As Integer)
            _version = value
        End Set
    End Property

    Sub New(_entityType As String, _cnString As String, Optional polling As Boolean = False)
        cnString = _cnString
        entityType = _entityType
        myData = New DataRecord(_cnString)

        Try
            GenerateList()
        Catch ex As Exception
            Throw
        End Try

    End Sub

    Public Sub GenerateList()
        Dim dt As DataTable
        Dim e As Entity
        Dim i, j As Integer

        ' Clearing first makes a repeated call replace the contents instead of appending
        ' duplicates.
        Me.Clear()

        Try
            dt = myData.GetRecords(entityType, "Number1, Number2, Number3, Number4, Number5, Number6", "1=1", "*", False)
            ' Both reads share one Try, so a failure in either leaves the list empty and raises a
            ' single ApplicationException.
            _version = myData.GetClassVersion(entityType)
        Catch ex As Exception
            Throw New ApplicationException("Error generating ListEntity:" & ex.Message)
        End Try

        'Create and populate entities
        For i = 0 To dt.Rows.Count - 1
            Dim d As New Dictionary(Of String, String)
            d("entityType") = entityType
            For j = 0 To dt.Columns.Count - 1
                ' Null column values become empty strings; a column already named entityType would
                ' make Add throw, since that key is set just above.
                d.Add(dt.Columns(j).ColumnName, If(Convert.IsDBNull(dt.Rows(i)(j)), "", dt.Rows(i)(j)))
            Next

            'Create an entity from the dictionary
            e = New Entity(d, cnString)

            'Add entity to list
            Me.Add(e)

            'Clear variables
            d = Nothing
            e = Nothing
        Next
        dt.Dispose()
    End Sub

    Public Function IncrementVersion() As Integer
        ' The stored version is replaced by the value DataRecord returns, so the version property
        ' matches the increment.
        _version = myData.IncrementClassVersion(entityType)
        Return _version
    End Function
End Class
