''' <summary>
''' Reads and writes the records of a project database: the entity tables, their link tables, the
''' class versions and the diagrams. Every call opens its own connection and closes it.
''' </summary>
Public Class DataRecord
    Private Const NumberOrder As String = "Number1, Number2, Number3, Number4, Number5, Number6"
    Private cnString As String
    Public sysSchema As DataTable

    Sub New(_cnString As String)
        cnString = _cnString
    End Sub

    Public Function TableExists(name As String) As Boolean
        Return CInt(Scalar(cnString, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @p0", name)) > 0
    End Function

    ''' <summary>
    ''' SELECT fields FROM table WHERE where ORDER BY orderBy. "*" stands for every column but the
    ''' diagrams; restricted takes ID, Number and Name alone.
    ''' </summary>
    Public Function GetRecords(table As String, orderBy As String, where As String, fields As String, restricted As Boolean) As DataTable
        If restricted OrElse fields = "*" Then fields = ColumnList(table, restricted, "")
        Return Query(cnString, "SELECT " & fields & " FROM [" & table & "] WHERE " & where & " ORDER BY " & orderBy)
    End Function

    ''' <summary>
    ''' The one record, every column, diagrams included.
    ''' </summary>
    Public Function GetRecord(table As String, properties As Dictionary(Of String, Object), ID As Integer, full As Boolean) As DataTable
        Return Query(cnString, "SELECT * FROM [" & table & "] WHERE ID = @p0", ID)
    End Function

    Public Function GetProperties(table As String, ID As Integer) As DataTable
        Return GetRecord(table, Nothing, ID, True)
    End Function

    ''' <summary>
    ''' Inserts the properties that are columns of the table and returns the new ID.
    ''' </summary>
    Public Function CreateRecord(table As String, properties As Dictionary(Of String, Object)) As Integer
        Dim values = ColumnValues(table, properties)
        Dim parameters = Enumerable.Range(0, values.Count).Select(Function(i) "@p" & i)
        Return CInt(Scalar(cnString, "INSERT INTO [" & table & "] ([" & String.Join("], [", values.Keys) & "]) VALUES (" & String.Join(", ", parameters) & "); SELECT SCOPE_IDENTITY()", values.Values.ToArray()))
    End Function

    ''' <summary>
    ''' Writes the properties that are columns of the table to record ID and returns ID.
    ''' </summary>
    Public Function UpdateRecord(table As String, properties As Dictionary(Of String, Object), ID As Integer) As Integer
        Dim values = ColumnValues(table, properties)
        Dim assignments = values.Keys.Select(Function(column, i) "[" & column & "] = @p" & i)
        Execute(cnString, "UPDATE [" & table & "] SET " & String.Join(", ", assignments) & " WHERE ID = @p" & values.Count, values.Values.Append(ID).ToArray())
        Return ID
    End Function

    Public Sub DeleteRecord(table As String, ID As Integer)
        Execute(cnString, "DELETE FROM [" & table & "] WHERE ID = @p0", ID)
    End Sub

    ''' <summary>
    ''' The first link table that exists of Link&lt;table&gt;&lt;child&gt;, Link&lt;child&gt;&lt;table&gt; and
    ''' Link&lt;ChildMap&gt;&lt;child&gt;; Nothing where none does.
    ''' </summary>
    Public Function GetLinkTable(table As String, child As String, polling As Boolean) As String
        For Each name In {"Link" & table & child, "Link" & child & table, "Link" & Schema.Find(sysSchema, table, "ChildTable", child, "ChildMap") & child}
            If TableExists(name) Then Return name
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The childMap records linked to record ID, in Number order. Record ID is the parent where the
    ''' link table starts with Link&lt;table&gt;, else the child.
    ''' </summary>
    Public Function GetRelatedRecords(table As String, child As String, childMap As String, ID As Integer, restricted As Boolean) As DataTable
        Dim link As String = GetLinkTable(table, child, False)
        Dim own, other As String
        If link.StartsWith("Link" & table) Then
            own = "parentID" : other = "childID"
        Else
            own = "childID" : other = "parentID"
        End If
        Return Query(cnString, "SELECT " & ColumnList(childMap, restricted, "c.") & " FROM [" & childMap & "] c JOIN [" & link & "] l ON c.ID = l." & other &
                     " WHERE l." & own & " = @p0 ORDER BY c." & NumberOrder.Replace(", ", ", c."), ID)
    End Function

    ''' <summary>
    ''' Adds the pair properties("parentID"), properties("childID"); False where it is there already.
    ''' </summary>
    Public Function CreateLinkRecord(linkTable As String, properties As Dictionary(Of String, Object)) As Boolean
        Dim parentID = properties("parentID"), childID = properties("childID")
        If CInt(Scalar(cnString, "SELECT COUNT(*) FROM [" & linkTable & "] WHERE parentID = @p0 AND childID = @p1", parentID, childID)) > 0 Then Return False
        Execute(cnString, "INSERT INTO [" & linkTable & "] (parentID, childID) VALUES (@p0, @p1)", parentID, childID)
        Return True
    End Function

    Public Sub DeleteLinkRecord(linkTable As String, parentID As Integer, childID As Integer)
        Execute(cnString, "DELETE FROM [" & linkTable & "] WHERE parentID = @p0 AND childID = @p1", parentID, childID)
    End Sub

    Public Sub DeleteComprisedRecord(linkTable As String, parentID As Integer, childID As Integer)
        DeleteLinkRecord(linkTable, parentID, childID)
    End Sub

    Public Sub DeleteAllLinksToChildren(linkTable As String, ID As Integer)
        Execute(cnString, "DELETE FROM [" & linkTable & "] WHERE parentID = @p0", ID)
    End Sub

    Public Sub DeleteLinkToParent(linkTable As String, ID As Integer)
        Execute(cnString, "DELETE FROM [" & linkTable & "] WHERE childID = @p0", ID)
    End Sub

    ''' <summary>
    ''' ID, Number and Name of the record's parents in its own hierarchy, Link&lt;table&gt;&lt;table&gt;.
    ''' </summary>
    Public Function GetParentRecords(table As String, ID As Integer) As DataTable
        Return Query(cnString, "SELECT p.ID, p.Number, p.Name FROM [" & table & "] p JOIN [Link" & table & table & "] l ON p.ID = l.parentID WHERE l.childID = @p0 ORDER BY p." & NumberOrder.Replace(", ", ", p."), ID)
    End Function

    Public Function IsTopNode(table As String, ID As Integer, polling As Boolean) As Boolean
        Return GetNumCopies(table, ID) = 0
    End Function

    ''' <summary>
    ''' How many parents the record has in its own hierarchy.
    ''' </summary>
    Public Function GetNumCopies(table As String, ID As Integer) As Integer
        Return CInt(Scalar(cnString, "SELECT COUNT(*) FROM [Link" & table & table & "] WHERE childID = @p0", ID))
    End Function

    ''' <summary>
    ''' The table's version in ClassVersion; 0 where it has no row.
    ''' </summary>
    Public Function GetClassVersion(table As String) As Integer
        Return CInt(If(Scalar(cnString, "SELECT Version FROM ClassVersion WHERE ClassName = @p0", table), 0))
    End Function

    Public Function IncrementClassVersion(table As String) As Integer
        If Execute(cnString, "UPDATE ClassVersion SET Version = Version + 1 WHERE ClassName = @p0", table) = 0 Then
            Execute(cnString, "INSERT INTO ClassVersion (ClassName, Version) VALUES (@p0, 1)", table)
        End If
        Return GetClassVersion(table)
    End Function

    Public Sub SaveDiagram(table As String, ms As MemoryStream, ID As Integer, type As String)
        Execute(cnString, "UPDATE [" & table & "] SET [Diagram_" & type & "] = @p0 WHERE ID = @p1", ms.ToArray(), ID)
    End Sub

    Public Sub GetDiagram(table As String, bw As BinaryWriter, ID As Integer, type As String)
        Dim diagram = Scalar(cnString, "SELECT [Diagram_" & type & "] FROM [" & table & "] WHERE ID = @p0", ID)
        If TypeOf diagram Is Byte() Then bw.Write(DirectCast(diagram, Byte()))
    End Sub

    Public Sub RemoveDiagram(table As String, ID As Integer, type As String)
        Execute(cnString, "UPDATE [" & table & "] SET [Diagram_" & type & "] = NULL WHERE ID = @p0", ID)
    End Sub

    ''' <summary>
    ''' The properties that are columns of the table, ID left out. A Number's dot-separated parts
    ''' also go to Number1 … Number6, so that records sort as "1.2" before "1.10".
    ''' </summary>
    Private Function ColumnValues(table As String, properties As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim tableColumns = Columns(table)
        Dim values As New Dictionary(Of String, Object)
        For Each kvp In properties
            If tableColumns.Contains(kvp.Key) AndAlso kvp.Key <> "ID" Then values(kvp.Key) = kvp.Value
        Next
        If properties.ContainsKey("Number") Then
            Dim parts = Convert.ToString(properties("Number")).Split("."c)
            Dim part As Integer
            For i = 1 To 6
                values("Number" & i) = If(i <= parts.Length AndAlso Integer.TryParse(parts(i - 1), part), CObj(part), DBNull.Value)
            Next
        End If
        Return values
    End Function

    Private Function Columns(table As String) As List(Of String)
        Return Query(cnString, "SELECT * FROM [" & table & "] WHERE 1 = 0").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList()
    End Function

    ''' <summary>
    ''' ID, Number and Name where restricted, else every column but the diagrams.
    ''' </summary>
    Private Function ColumnList(table As String, restricted As Boolean, prefix As String) As String
        Dim names = If(restricted, New List(Of String) From {"ID", "Number", "Name"}, Columns(table).FindAll(Function(c) Not c.StartsWith("Diagram_")))
        Return prefix & "[" & String.Join("], " & prefix & "[", names) & "]"
    End Function

    Friend Shared Function Query(cnString As String, sql As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(cnString)
            Dim DA As New SqlDataAdapter(Command(cn, sql, values))
            DA.Fill(dt)
        End Using
        Return dt
    End Function

    Friend Shared Function Execute(cnString As String, sql As String, ParamArray values() As Object) As Integer
        Using cn As New SqlConnection(cnString)
            cn.Open()
            Return Command(cn, sql, values).ExecuteNonQuery()
        End Using
    End Function

    Friend Shared Function Scalar(cnString As String, sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(cnString)
            cn.Open()
            Return Command(cn, sql, values).ExecuteScalar()
        End Using
    End Function

    Private Shared Function Command(cn As SqlConnection, sql As String, values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, cn)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function
End Class
