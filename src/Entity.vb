' Wraps one database record as an Entity: a property dictionary keyed by column name, with
' "entityType" naming the table and "ID" naming the row. Every read or write goes through a
' DataRecord built from the connection string, and a Schema says which tables relate and how.
' Construction copies the given properties and loads the relation map; the child lists are read
' lazily and cached. Equality, hashing and ordering use the "ID" and "Number" properties. Link
' records live in tables named "Link" plus the parent and child table names, and most link methods
' work out which side holds which ID.
Imports System.IO
Imports System.Collections.Generic
Imports OCDB.DA

Public Class Entity
    Implements IComparable, IEquatable(Of Entity)
    ''' <summary>
    ''' Built in Init before myData, because myData.sysSchema is copied from it.
    ''' </summary>
    Private schema As Schema
    Private myData As DataRecord
    Protected _ms As MemoryStream
    ''' <summary>
    ''' Kept so that GetChildren can build child Entities on the same connection.
    ''' </summary>
    Private cnString As String
    ''' <summary>
    ''' Two entities are equal when their "ID" values compare equal, whatever their other properties
    ''' hold. An entity with no "ID" key, such as one not yet saved by CreateRecord, throws
    ''' KeyNotFoundException here and in GetHashCode.
    ''' </summary>
    Public Overloads Function Equals(other As Entity) As Boolean Implements IEquatable(Of Entity).Equals
        If other Is Nothing Then Return False
        Return (Me.properties("ID") = other.properties("ID"))
    End Function
    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        ' Check for null values and compare run-time types.
        If obj Is Nothing Then Return False

        ' Any object that is not an Entity, including one of an unrelated type, is unequal rather
        ' than an error.
        Dim ent = TryCast(obj, Entity)
        If ent Is Nothing Then Return False
        Return Equals(ent)
    End Function

    ''' <summary>
    ''' Hashes only the ID, so it agrees with Equals: two entities for the same row land in the same
    ''' hash bucket even if their other properties differ.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.properties("ID").GetHashCode
    End Function
    Public Shared Operator =(ent1 As Entity, ent2 As Entity) As Boolean
        ' Object.Equals handles the Nothing cases: two Nothing operands are equal, and exactly one
        ' Nothing operand is unequal. Otherwise Equals would be called on a null reference.
        If ent1 Is Nothing OrElse ent2 Is Nothing Then Return [Object].Equals(ent1, ent2)
        Return ent1.Equals(ent2)
    End Operator
    Public Shared Operator <>(ent1 As Entity, ent2 As Entity) As Boolean
        If ent1 Is Nothing OrElse ent2 Is Nothing Then Return Not [Object].Equals(ent1, ent2)
        Return Not ent1.Equals(ent2)
    End Operator
    ''' <summary>
    ''' Cache of related rows: table name to a list of rows, each row a column-to-string map. It
    ''' stays Nothing until GetRelationships first runs.
    ''' </summary>
    Protected _rels As Dictionary(Of String, List(Of Dictionary(Of String, String)))
    'properties = Dictionary<string, object>
    Protected _properties As New Dictionary(Of String, Object)
    Protected _tablename As String
    ''' <summary>
    ''' Filled by Schema.LoadRelations in Init. GetRelationships ignores each key and uses each
    ''' value as a child table name.
    ''' </summary>
    Public relationships As Dictionary(Of String, String)
    ''' <summary>
    ''' Loads on first access through GetRelationships, which also stores the result in _rels, so
    ''' later reads return the cached lists without querying.
    ''' </summary>
    Public ReadOnly Property rels() As Dictionary(Of String, List(Of Dictionary(Of String, String)))
        Get
            If _rels IsNot Nothing Then
                Return _rels
            Else
                Return GetRelationships()
            End If
        End Get
    End Property
    ''' <summary>
    ''' Appends a row to the cached list for childTable, turning DBNull values into "". Only the
    ''' in-memory cache changes; nothing goes through myData here. A childTable that is not already
    ''' a key throws KeyNotFoundException.
    ''' </summary>
    Public Sub UpdateRelationship(childTable As String, properties As Dictionary(Of String, Object))
        Dim child As New Dictionary(Of String, String)
        For Each key In properties
            child(key.Key) = If(Convert.IsDBNull(key.Value), "", key.Value)
        Next

        rels(childTable).Add(child)
    End Sub
    ''' <summary>
    ''' Removes the first cached row whose "ID" string equals childID. Exit For is needed because
    ''' the list is changed while it is being enumerated, and the enumerator would fail on its next
    ''' step.
    ''' </summary>
    Public Sub RemoveRelationship(childTable As String, childID As Integer)
        'remove record
        For Each child In rels(childTable)
            If child("ID") = CStr(childID) Then
                rels(childTable).Remove(child)
                Exit For
            End If
        Next
    End Sub
    Public Property properties As Dictionary(Of String, Object)
        Get
            Return _properties
        End Get
        Set(value As Dictionary(Of String, Object))
            _properties = value
        End Set
    End Property
    Public Property tablename As String
        Get
            Return Me._tablename
        End Get
        Set(value As String)
            Me._tablename = value
        End Set
    End Property
    ''' <summary>
    ''' Default property, so entity("X") asks whether column "Diagram_X" of this record holds a
    ''' non-empty byte array. DBNull and a zero-length array both give False.
    ''' </summary>
    Default Public ReadOnly Property hasDiagram(diagramType As String) As Boolean
        Get
            Dim dt As DataTable = Nothing

            Try
                dt = myData.GetRecord(tablename, properties, properties("ID"), True)
                Return (Not dt.Rows(0)("Diagram_" & diagramType) Is DBNull.Value AndAlso DirectCast(dt.Rows(0)("Diagram_" & diagramType), Byte()).Length <> 0)
            Catch ex As Exception
                ' Rewrapping keeps only the message, so callers see a plain Exception whatever
                ' failed, including a missing row or column.
                Throw New Exception("Error getting diagram: " & ex.Message)
            End Try
        End Get
    End Property
    Public ReadOnly Property isTopNode(Optional polling As Boolean = False) As Boolean
        Get
            Try
                Return myData.IsTopNode(tablename, properties("ID"), polling)
            Catch ex As Exception
                Throw New Exception("Error checking top node: " & ex.Message)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Both public constructors end in Init, so any Entity has a DataRecord, a Schema and a
    ''' relation map before it is used.
    ''' </summary>
    Public Sub New(ByVal newProperties As Dictionary(Of String, Object), _cnString As String)
        Init(newProperties, _cnString)
    End Sub
    ''' <summary>
    ''' Copies string values into an object dictionary, so the rest of the class works with a single
    ''' property type.
    ''' </summary>
    Public Sub New(ByVal newProperties As Dictionary(Of String, String), _cnString As String)
        Dim props As New Dictionary(Of String, Object)
        For Each key In newProperties
            props(key.Key) = newProperties(key.Key)
        Next
        Init(props, _cnString)
    End Sub
    ''' <summary>
    ''' The properties are copied key by key into this instance's own dictionary, so later changes
    ''' to the caller's dictionary do not affect the entity. Without an "entityType" key, tablename
    ''' stays Nothing when LoadRelations is called.
    ''' </summary>
    Private Sub Init(ByVal newProperties As Dictionary(Of String, Object), _cnString As String)
        cnString = _cnString
        schema = New Schema(_cnString)
        myData = New DataRecord(_cnString)
        myData.sysSchema = schema.sysSchema
        For Each Key In newProperties.Keys
            properties.Add(Key, newProperties(Key))
        Next
        If properties.Keys.Contains("entityType") Then
            tablename = CType(properties("entityType"), String)
        End If
        Try
            relationships = schema.LoadRelations(tablename, False)
        Catch ex As Exception
            Throw New Exception("Error getting Entity relationships: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Blocks parameterless construction, since without a connection string and properties no
    ''' DataRecord or tablename could be set up.
    ''' </summary>
    Public Sub New()
        Throw New Exception("Cannot create a new entity without passing a parameter.")
    End Sub
    ''' <summary>
    ''' Links this entity as a child of parentID in the same-table link table, for example "LinkAA"
    ''' when entityType is "A". Unlike ComprisedByParent, it does not refuse a parentID equal to the
    ''' entity's own ID.
    ''' </summary>
    Public Sub SetComprisedBy(parentID As Integer)
        Dim prop As New Dictionary(Of String, Object)
        prop.Add("parentTable", tablename)
        prop.Add("childTable", tablename)
        prop.Add("parentID", parentID)
        prop.Add("childID", properties("ID"))
        Dim LinkTable As String = "Link" & properties("entityType") & properties("entityType")
        Try
            myData.CreateLinkRecord(LinkTable, prop)
        Catch ex As Exception
            Throw New Exception("Error creating link record: " & ex.Message)
        End Try
    End Sub
    Public Sub RefreshProperties()
        Dim dt As New DataTable
        Try
            ' Fetching before Clear means a failed query leaves the current properties untouched.
            dt = myData.GetProperties(tablename, properties("ID"))
        Catch ex As Exception
            Throw New Exception("Error getting properties: " & ex.Message)
        End Try
        properties.Clear()
        ' Every column is read from row 0, so the query must return at least one row whenever it
        ' returns columns.
        If dt.Columns.Count > 0 Then
            For col = 0 To dt.Columns.Count - 1
                properties.Add(dt.Columns(col).ColumnName, dt.Rows(0)(col))
            Next
        End If
        ' Re-added after the reload so that code reading properties("entityType"), such as
        ' CreateRecord, GetChildTable and isCopied, still finds it.
        properties.Add("entityType", tablename)
    End Sub
    ''' <summary>
    ''' For each relation, reads the child rows linked to this ID and turns each into a
    ''' column-to-string map, with DBNull as "". The lists are keyed by child table, so two
    ''' relations naming the same child table make rels.Add throw ArgumentException. The result
    ''' replaces the _rels cache.
    ''' </summary>
    Public Function GetRelationships() As Dictionary(Of String, List(Of Dictionary(Of String, String)))
        Dim rels As New Dictionary(Of String, List(Of Dictionary(Of String, String)))
        Dim child As Dictionary(Of String, String)
        Dim childList As List(Of Dictionary(Of String, String))
        Dim dt As DataTable
        Dim childTable As String
        Dim parentTable As String
        For Each kvp As KeyValuePair(Of String, String) In relationships
            parentTable = kvp.Key
            childTable = kvp.Value
            Try
                dt = myData.GetRelatedRecords(tablename, childTable, schema.GetChildMap(tablename, childTable), properties("ID"), False)
            Catch ex As Exception
                Throw New Exception("Error getting Entity relationships: " & ex.Message)
            End Try
            childList = New List(Of Dictionary(Of String, String))
            If dt.Rows.Count > 0 Then
                For row = 0 To dt.Rows.Count - 1
                    child = New Dictionary(Of String, String)
                    For col = 0 To dt.Columns.Count - 1
                        child.Add(dt.Columns(col).ColumnName, If(Convert.IsDBNull(dt.Rows(row)(col)), "", dt.Rows(row)(col)))
                    Next
                    childList.Add(child)
                Next
            End If
            rels.Add(childTable, childList)
        Next
        _rels = rels
        Return rels
    End Function
    ''' <summary>
    ''' Clearing first means that if the reload throws, the cache is left empty rather than holding
    ''' stale rows.
    ''' </summary>
    Public Sub RefreshLinks()
        If _rels IsNot Nothing Then
            _rels.Clear()
        End If
        Try
            _rels = GetRelationships()
        Catch ex As Exception
            Throw New Exception("Error refreshing Entity links: " & ex.Message)
        End Try
    End Sub
    Public Function GetChildObject(relationship As String)
        Try
            Return schema.GetChildObject(tablename, relationship, False)
        Catch ex As Exception
            Throw New Exception("Error getting Entity child object: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Writes the given values, not this entity's own properties, to the row with this entity's ID.
    ''' It then reloads, so properties reflects what was stored, including columns the caller did
    ''' not send.
    ''' </summary>
    Public Function UpdateRecord(ByVal pageProperties As Dictionary(Of String, Object)) As Integer
        Dim properties As New Dictionary(Of String, Object)
        Dim ID As Integer
        For Each kvp In pageProperties
            properties.Add(kvp.Key, kvp.Value)
        Next
        Try
            ID = myData.UpdateRecord(tablename, properties, Me.properties("ID"))
        Catch ex As Exception
            Throw New Exception("Error updating Entity record: " & ex.Message)
        End Try
        RefreshProperties()

        Return ID
    End Function
    Public Function CreateRecord() As Integer
        ' A copy is passed, so the dictionary given to CreateRecord is separate from the
        ' properties that get "ID" afterwards.
        Dim properties As New Dictionary(Of String, Object)
        For Each kvp In Me.properties
            properties.Add(kvp.Key, kvp.Value)
        Next
        Dim ID As Integer
        Try
            ID = myData.CreateRecord(Me.properties("entityType"), properties)
        Catch ex As Exception
            Throw New Exception("Error creating Entity record: " & ex.Message)
        End Try
        ' Add, not assignment, so calling this on an entity that already has an "ID" throws
        ' ArgumentException after the row has already been inserted.
        Me.properties.Add("ID", ID)
        Return ID
    End Function
    ''' <summary>
    ''' Removes links in both directions for every category before deleting the row itself. Take
    ''' tablename "A" and category "B": "LinkAB" loses the rows where this ID is the parent, and
    ''' "LinkBA" loses the rows where it is the child.
    ''' </summary>
    Public Sub Delete()
        'delete all links GOING to this object
        Try
            For Each item As String In schema.categories
                If myData.TableExists("Link" & tablename & item) Then
                    myData.DeleteAllLinksToChildren("Link" & tablename & item, CInt(properties("ID")))
                End If
                If myData.TableExists("Link" & item & tablename) Then
                    myData.DeleteLinkToParent("Link" & item & tablename, CInt(properties("ID")))
                End If
                ' Only when the schema maps this table to an Input table are the Input and Output
                ' link tables also cleared of this ID as parent.
                If schema.GetChildMap(tablename, "Input") <> "" Then
                    'delete links from capability children as well if capability
                    If myData.TableExists("Link" & schema.GetChildMap(tablename, "Input") & "Input") Then
                        myData.DeleteLinkToParent("Link" & schema.GetChildMap(tablename, "Input") & "Input", CInt(properties("ID")))
                    End If
                    If myData.TableExists("Link" & schema.GetChildMap(tablename, "Output") & "Output") Then
                        myData.DeleteLinkToParent("Link" & schema.GetChildMap(tablename, "Output") & "Output", CInt(properties("ID")))
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Error deleting Entity record links: " & ex.Message)
        End Try
        Try
            myData.DeleteRecord(tablename, properties("ID"))
        Catch ex As Exception
            Throw New Exception("Error deleting Entity record: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The link table name decides which side is the parent. Take tablename "A" and child "B":
    ''' "LinkA…" stores this ID as parentID, while "LinkB…" stores childID as parentID. If neither
    ''' pattern matches, an empty property set is sent.
    ''' </summary>
    Public Function CreateLink(ByVal child As String, ByVal childID As Integer) As Boolean
        Dim LinkTable As String
        Dim newProperties As New Dictionary(Of String, Object)
        Try
            LinkTable = myData.GetLinkTable(tablename, child, False)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' Checked first, so for a same-table link, where tablename equals child, this entity is
        ' always the parent. Like treats characters such as [, ? and # in a table name as pattern
        ' syntax.
        If LinkTable Like "Link" & tablename & "*" Then 'Entity carries ID
            newProperties.Add("parentID", properties("ID"))
            newProperties.Add("childID", childID)
        ElseIf LinkTable Like "Link" & child & "*" Or LinkTable Like "Link" & schema.GetChildMap(tablename, child) & "*" Then 'child carries ID
            newProperties.Add("parentID", childID)
            newProperties.Add("childID", properties("ID"))
        End If
        Try
            Return myData.CreateLinkRecord(LinkTable, newProperties)
        Catch ex As Exception
            Throw New Exception("Error creating Entity link record: " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Resolves the link table and orders the two IDs so that ID is the parent side and childID the
    ''' child side. It returns the relationship name: childType itself, or the mapped table for
    ''' Input and Output.
    ''' </summary>
    Public Function DeleteLink(ByVal childType As String, ByVal childID As String, ByVal childTable As String) As String
        Dim LinkTable As String = ""
        Dim relationship As String = childType
        Dim ID As Integer = properties("ID")
        ' For a same-table link other than "SystemRequirement", the table comes from GetLinkTable.
        ' The IDs are swapped when no "Link"+table+childType table exists.
        If tablename = childTable And childType <> "SystemRequirement" Then
            Try
                LinkTable = myData.GetLinkTable(tablename, childType, False)
            Catch ex As Exception
                Throw New Exception("Error deleting Entity link record: " & ex.Message)
            End Try
            If Not myData.TableExists("Link" & tablename & childType) Then
                ID = CInt(childID)
                childID = CStr(properties("ID"))
            End If
        Else
            If myData.TableExists("Link" & tablename & childType) Then
                LinkTable = "Link" & tablename & childType
                ID = properties("ID")
            ElseIf myData.TableExists("Link" & childType & tablename) Then
                LinkTable = "Link" & childType & tablename
                ID = CInt(childID)
                childID = CStr(properties("ID"))
            ElseIf childType = "Input" Or childType = "Output" Then
                LinkTable = "Link" & schema.GetChildMap(tablename, childType) & childType
                Try
                    relationship = schema.GetChildMap(tablename, childType)
                Catch ex As Exception
                    Throw New Exception("Error in Entity getting ChildMap for " & tablename & " and " & childType & ": " & ex.Message)
                End Try
                ID = CInt(childID)
                childID = CStr(properties("ID"))
            Else
                ' In this case LinkTable stays "" and DeleteLinkRecord below is still called with
                ' it.
                MsgBox("Couldn't resolve the Link table to delete the record  from.")
            End If
        End If
        Try
            myData.DeleteLinkRecord(LinkTable, ID, CInt(childID))
        Catch ex As Exception
            Throw New Exception("Error deleting Entity link record: " & ex.Message)
        End Try
        Return relationship
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty list, when the schema has no mapping for IO. Callers must
    ''' check for this, as IsInputToChild does with If(inputs, …).
    ''' </summary>
    Public Function GetRelatedItems(ByVal IO As String) As List(Of String())
        'returns ID, number, name, trigger boolean, interface boolean
        Dim relatedData As New DataTable
        Dim relatedItems As New List(Of String())
        Dim relatedType As String
        Try
            relatedType = schema.GetChildMap(tablename, IO)
        Catch ex As Exception
            Throw New Exception("Error getting related items in Entity: " & ex.Message)
        End Try

        If Not relatedType Is Nothing Then
            Try
                relatedData = myData.GetRelatedRecords(tablename, IO, relatedType, properties("ID"), False)
            Catch ex As Exception
                Throw New Exception("Error getting related records in Entity: " & ex.Message)
            End Try
            Dim row As Integer
            For row = 0 To relatedData.Rows.Count - 1
                ' Slot 3 defaults to "FALSE" and slot 4 to Nothing. They are overwritten only when
                ' the result has a chkTrigger or chkInterface column, and a DBNull value there
                ' becomes "False".
                Dim item(5) As String 'Value ID, number, name, trigger boolean, interface boolean
                item(0) = relatedData.Rows(row)("ID")
                item(1) = relatedData.Rows(row)("Number")
                item(2) = relatedData.Rows(row)("Name")
                item(3) = "FALSE"
                For column = relatedData.Columns.Count - 1 To 0 Step -1
                    ' Like without wildcards matches the whole column name only, so this loop just
                    ' tests whether the column exists before reading it by name.
                    If relatedData.Columns(column).ColumnName Like "chkTrigger" Then


                        item(3) = IIf(IsDBNull(relatedData.Rows(row)("chkTrigger")), "False", relatedData.Rows(row)("chkTrigger"))
                    End If
                Next
                For column = relatedData.Columns.Count - 1 To 0 Step -1
                    If relatedData.Columns(column).ColumnName Like "chkInterface" Then
                        item(4) = IIf(IsDBNull(relatedData.Rows(row)("chkInterface")), "False", relatedData.Rows(row)("chkInterface"))
                    End If
                Next
                relatedItems.Add(item)
            Next
            Return relatedItems
        Else
            Return Nothing
        End If
    End Function
    Public Function GetChildTable(ByVal relationship As String) As String
        Try
            Return schema.GetChildMap(properties("entityType"), relationship)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' An unmapped relationship, where childType is Nothing, gives an empty list. Each row becomes
    ''' a new Entity tagged with childType, which builds its own Schema and DataRecord and loads its
    ''' own relations, so a query runs per child.
    ''' </summary>
    Public Function GetChildren(ByVal relationship As String, Optional ByVal restrictedFields As Boolean = False) As List(Of Entity)
        Dim child As Dictionary(Of String, Object)
        Dim children As New List(Of Entity)
        Dim dt As DataTable
        Dim childType As String
        Try
            childType = schema.GetChildObject(tablename, relationship, False)
        Catch ex As Exception
            Throw New Exception("Failed to get child object for " & tablename & " and " & relationship & ": " & ex.Message)
        End Try
        If Not childType Is Nothing Then
            Try
                dt = myData.GetRelatedRecords(tablename, childType, schema.GetChildMap(tablename, childType), properties("ID"), restrictedFields)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            If dt.Rows.Count > 0 Then
                For row = 0 To dt.Rows.Count - 1
                    child = New Dictionary(Of String, Object)
                    For col = 0 To dt.Columns.Count - 1
                        ' DBNull becomes "", so child properties never hold DBNull, unlike those
                        ' loaded by RefreshProperties.
                        child.Add(dt.Columns(col).ColumnName, If(Convert.IsDBNull(dt.Rows(row)(col)), "", dt.Rows(row)(col)))
                    Next
                    child.Add("entityType", childType)
                    children.Add(New Entity(child, cnString))
                Next
            End If
        End If
        Return children
    End Function

    Public Function GetParents() As List(Of String())
        'returns ID, number, name
        Dim parentData As DataTable
        Dim parents As New List(Of String())
        Try
            parentData = myData.GetParentRecords(tablename, properties("ID"))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        If parentData.Rows.Count > 0 Then
            For row = 0 To parentData.Rows.Count - 1
                ' Three slots are filled by column position, so the parent query must return ID,
                ' number and name in that order. A fourth column would overflow the array.
                Dim parent(2) As String
                For col = 0 To parentData.Columns.Count - 1
                    parent(col) = If(Convert.IsDBNull(parentData.Rows(row)(col)), "", parentData.Rows(row)(col))
                Next
                parents.Add(parent)
            Next
        End If
        Return parents 'IDs, numbers, names
    End Function
    ''' <summary>
    ''' Searches depth first through "Comprises" children for one whose Input items include ID.
    ''' found is passed ByRef through the recursion, so a match at any depth stops the loops above
    ''' it. The recursion ends only at entities without Comprises children, so those links must form
    ''' no cycle; ComprisedByParent only blocks an entity linking to itself.
    ''' </summary>
    Public Function IsInputToChild(ByVal ID As String, Optional ByRef found As Boolean = False) As Boolean

        Dim children As List(Of Entity)
        Dim inputs As List(Of String())

        Try
            children = GetChildren("Comprises")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        For Each child In children
            Try
                ' The recursive call runs before this child's own inputs are checked. If it sets
                ' found, the scan below finds nothing new, and the loop exits after this child.
                child.IsInputToChild(ID, found)
                inputs = child.GetRelatedItems("Input")
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            ' A child with no mapping for this direction has Nothing for its related items.
            For Each relinput In If(inputs, New List(Of String()))
                If relinput(0) = ID Then
                    found = True
                    Exit For
                End If
            Next
            If found Then Exit For
        Next
        Return found
    End Function

    ''' <summary>
    ''' Mirrors IsInputToChild, using each descendant's "Output" items instead of its inputs.
    ''' </summary>
    Public Function IsOutputFromChild(ByVal ID As String, Optional ByRef found As Boolean = False) As Boolean

        Dim children As List(Of Entity)
        Dim outputs As List(Of String())

        Try
            children = GetChildren("Comprises")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        For Each child In children
            Try
                child.IsOutputFromChild(ID, found)
                outputs = child.GetRelatedItems("Output")
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            ' A child with no mapping for this direction has Nothing for its related items.
            For Each reloutput In If(outputs, New List(Of String()))
                If reloutput(0) = ID Then
                    found = True
                    Exit For
                End If
            Next
            If found Then Exit For
        Next
        Return found
    End Function
    ''' <summary>
    ''' Appends the Input items of every descendant, but not of this entity, to the caller's list.
    ''' Each child's descendants come before that child's own inputs, and duplicates are kept.
    ''' </summary>
    Public Sub GetSubordinateInputs(ByRef inputs As List(Of String()))

        Dim children As List(Of Entity)
        Dim relInputs As List(Of String())
        Try
            children = GetChildren("Comprises")
            For Each child In children

                child.GetSubordinateInputs(inputs)
                relInputs = child.GetRelatedItems("Input")
                If Not relInputs Is Nothing Then

                    For Each relInput In relInputs
                        inputs.Add(relInput)
                    Next
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Refuses to make an entity its own parent: with parentID 7 and ID 7 it returns False and
    ''' writes nothing. Otherwise it returns whatever CreateLinkRecord reports.
    ''' </summary>
    Public Function ComprisedByParent(parentID As Integer) As Boolean
        Dim pageProperties As New Dictionary(Of String, Object)
        pageProperties.Add("parentTable", Me.tablename)
        pageProperties.Add("childTable", Me.tablename)
        pageProperties.Add("parentID", parentID)
        pageProperties.Add("childID", properties("ID"))
        Dim LinkTable As String = "Link" + Me.tablename + Me.tablename
        Try
            If pageProperties("parentID") = pageProperties("childID") Then Return False
            Return myData.CreateLinkRecord(LinkTable, pageProperties)
        Catch ex As Exception
            Throw New Exception("Error creating link to parent record: " & ex.Message)
        End Try
    End Function
    Public Sub DeleteComprisedByParent(ParentID As Integer)
        Try
            myData.DeleteComprisedRecord("Link" + Me.tablename + Me.tablename, ParentID, properties("ID"))
            ' The class version is bumped only after the delete call returns without error.
            myData.IncrementClassVersion(Me.tablename)
        Catch ex As Exception
            Throw New Exception("Error deleting link to parent record: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' One copy is the record itself, so a count of 1 gives False and 2 or more gives True.
    ''' </summary>
    Public Function isCopied() As Boolean
        Dim numCopies As Integer
        Try
            numCopies = myData.GetNumCopies(properties("entityType"), properties("ID"))
            Return numCopies > 1
        Catch ex As Exception
            Throw New Exception("Error checking for Entity copies: " & ex.Message)
        End Try
    End Function
    Public Sub SaveDiagram(ByRef ms As MemoryStream, diagramType As String)
        Try
            myData.SaveDiagram(Me.tablename, ms, Me.properties("ID"), diagramType)
        Catch ex As Exception
            Throw New Exception("Error saving diagram: " & ex.Message)
        End Try
    End Sub

    Public Sub GetDiagram(ByRef bw As BinaryWriter, diagramtype As String)
        Try
            myData.GetDiagram(Me.tablename, bw, Me.properties("ID"), diagramtype)
        Catch ex As Exception
            Throw New Exception("Error getting diagram: " & ex.Message)
        End Try
    End Sub
    Public Sub RemoveDiagram(diagramtype As String)
        Try
            myData.RemoveDiagram(Me.tablename, Me.properties("ID"), diagramtype)
        Catch ex As Exception
            Throw New Exception("Error removing diagram: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each call returns a new comparer. It orders by the "Number" values as strings, so "1.10"
    ''' sorts before "1.2", because '1' precedes '2' at the third character.
    ''' </summary>
    Public Shared Function sortByNumber() As IComparer(Of Entity)
        Return New SortByNumberHelper()
    End Function
    Private Class SortByNumberHelper
        Implements IComparer(Of Entity)

        Public Function Compare(e1 As Entity, e2 As Entity) As Integer Implements IComparer(Of Entity).Compare
            Return String.Compare(CStr(e1.properties("Number")), CStr(e2.properties("Number")))
        End Function
    End Class
    ''' <summary>
    ''' Numbers the children of every _parent row in query order. With parent Number "2" and three
    ''' children, they become "2.1", "2.2" and "2.3". It returns the ID from the last update, or 0
    ''' when no child exists.
    ''' </summary>
    Public Function Renumber(ByVal _parent As String, ByVal _child As String) As Integer
        Dim parents As DataTable
        Dim children As DataTable
        Dim parentNum As String
        Dim props As New Dictionary(Of String, Object)
        Dim ID As Integer
        Try
            parents = myData.GetRecords(_parent, "Number1, Number2, Number3, Number4, Number5, Number6", "1=1", "*", False) 'retrieve all parent records
            For row = 0 To parents.Rows.Count - 1 'iterate through parent rows
                parentNum = parents.Rows(row)("Number")
                children = myData.GetRelatedRecords(_parent, _child, schema.GetChildMap(_parent, _child), parents.Rows(row)("ID"), False)
                For childRow = 0 To children.Rows.Count - 1
                    ' One dictionary is reused for every update, so it is cleared to leave only
                    ' "Number" in each call.
                    props.Clear()
                    props.Add("Number", parentNum + "." + CStr(childRow + 1))
                    ID = myData.UpdateRecord(_child, props, CInt(children.Rows(childRow)("ID")))
                Next
                children = Nothing
            Next
            Return ID
        Catch ex As Exception
            Throw New Exception("Error renumbering Entity: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' obj is passed straight to the Entity comparer, so comparing against a non-Entity fails in
    ''' the conversion rather than returning an order.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return sortByNumber().Compare(Me, obj)
    End Function
End Class
