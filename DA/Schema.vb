''' <summary>
''' The relationships of a project database, read once from its SysSchema table: one row a
''' relationship, from ParentTable to ChildTable, whose records are held in ChildMap.
''' </summary>
Public Class Schema
    Public sysSchema As DataTable

    Sub New(cnString As String)
        sysSchema = DataRecord.Query(cnString, "SELECT ParentTable, Relationship, ChildTable, ChildMap FROM SysSchema")
    End Sub

    ''' <summary>
    ''' Every table that holds records: each ParentTable and ChildMap, once.
    ''' </summary>
    Public ReadOnly Property categories As List(Of String)
        Get
            Dim tables As New List(Of String)
            For Each row As DataRow In sysSchema.Rows
                For Each table As String In {row("ParentTable"), row("ChildMap")}
                    If Not tables.Contains(table) Then tables.Add(table)
                Next
            Next
            Return tables
        End Get
    End Property

    ''' <summary>
    ''' Relationship → ChildTable for each relationship of the table; empty for Nothing.
    ''' </summary>
    Public Function LoadRelations(table As String, polling As Boolean) As Dictionary(Of String, String)
        Dim relations As New Dictionary(Of String, String)
        For Each row As DataRow In sysSchema.Rows
            If row("ParentTable") = table Then relations(row("Relationship")) = row("ChildTable")
        Next
        Return relations
    End Function

    ''' <summary>
    ''' The table that holds the child records; Nothing where the table has no such child.
    ''' </summary>
    Public Function GetChildMap(table As String, child As String) As String
        Return Find(sysSchema, table, "ChildTable", child, "ChildMap")
    End Function

    ''' <summary>
    ''' The child that the relationship leads to; Nothing where the table has no such relationship.
    ''' </summary>
    Public Function GetChildObject(table As String, relationship As String, polling As Boolean) As String
        Return Find(sysSchema, table, "Relationship", relationship, "ChildTable")
    End Function

    Friend Shared Function Find(sysSchema As DataTable, table As String, column As String, value As String, result As String) As String
        For Each row As DataRow In sysSchema.Rows
            If row("ParentTable") = table AndAlso row(column) = value Then Return row(result)
        Next
        Return Nothing
    End Function
End Class
