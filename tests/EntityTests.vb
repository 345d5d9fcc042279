''' <summary>
''' Tests Entity and ListEntity on the project that NewProject() gives. Records are created, updated
''' and deleted with their links, and reread to see what was stored. Lists are checked for number
''' order and a class version, records are given diagrams, and entities are compared by ID and
''' sorted.
''' </summary>
Public Class EntityTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own
    ''' NewProject() connection string.
    ''' </summary>
    Private ReadOnly cn As String = NewProject().cnString

    ''' <summary>
    ''' Reads a record back through a second Entity that holds only entityType and ID, so the
    ''' asserts see what was stored rather than the caller's copy; it fits Capability records only.
    ''' </summary>
    Private Function Reread(record As Entity) As Entity
        Dim read As New Entity(New Dictionary(Of String, Object) From {{"entityType", "Capability"}, {"ID", record.properties("ID")}}, cn)
        read.RefreshProperties()
        Return read
    End Function

    <Fact>
    Sub CreateRecordStoresTheRecord()
        Dim first As Entity = NewEntity(cn, "Capability", "1.2", "First")
        Dim second As New Entity(New Dictionary(Of String, Object) From {{"entityType", "Capability"}, {"Number", "2"}, {"Name", "Second"}}, cn)

        Dim ID As Integer = second.CreateRecord()

        Assert.NotEqual(CInt(first.properties("ID")), ID)
        Assert.Equal(ID, CInt(second.properties("ID")))
        Assert.Equal("Second", CStr(Reread(second).properties("Name")))
        Assert.Equal("1.2", CStr(Reread(first).properties("Number")))
    End Sub

    <Fact>
    Sub UpdateRecordAndRefreshProperties()
        Dim record As Entity = NewEntity(cn, "Capability", "1", "Old")
        Dim other As Entity = NewEntity(cn, "Capability", "2", "Untouched")

        Assert.Equal(CInt(record.properties("ID")), record.UpdateRecord(New Dictionary(Of String, Object) From {{"Name", "New"}, {"Number", "3.1"}}))
        Assert.Equal("New", CStr(record.properties("Name")))
        Assert.Equal("3.1", CStr(record.properties("Number")))
        Assert.Equal("Capability", CStr(record.properties("entityType")))

        ' Writing through another Entity leaves record's copy stale until RefreshProperties; the
        ' check on other shows that the update touched only its own ID.
        Reread(record).UpdateRecord(New Dictionary(Of String, Object) From {{"Name", "Written elsewhere"}})
        record.RefreshProperties()
        Assert.Equal("Written elsewhere", CStr(record.properties("Name")))
        Assert.Equal("Untouched", CStr(Reread(other).properties("Name")))
    End Sub

    <Fact>
    Sub DeleteRemovesTheRecordAndItsLinks()
        Dim parent As Entity = NewEntity(cn, "Capability", "1", "Parent")
        Dim record As Entity = NewEntity(cn, "Capability", "1.1", "Record")
        Dim child As Entity = NewEntity(cn, "Capability", "1.1.1", "Child")
        Dim requirement As Entity = NewEntity(cn, "SystemRequirement", "1", "Requirement")
        Dim info As Entity = NewEntity(cn, "Information", "1", "Info")
        ' The record gets a parent and a child in its own hierarchy, a SystemRequirement link, and
        ' Input and Output links to the same Information record; all four link tables are expected
        ' to be empty after Delete.
        record.ComprisedByParent(parent.properties("ID"))
        child.ComprisedByParent(record.properties("ID"))
        record.CreateLink("SystemRequirement", requirement.properties("ID"))
        record.CreateLink("Input", info.properties("ID"))
        record.CreateLink("Output", info.properties("ID"))

        record.Delete()

        Assert.Equal({"Parent", "Child"}, New ListEntity("Capability", cn).Select(Function(e) CStr(e.properties("Name"))))
        For Each linkTable In {"LinkCapabilityCapability", "LinkCapabilitySystemRequirement", "LinkInformationInput", "LinkInformationOutput"}
            Assert.Equal(0, LinkRows(cn, linkTable))
        Next
    End Sub

    <Fact>
    Sub ListEntityHoldsEveryRecordInNumberOrder()
        ' Numbers go in out of order and are expected back as 1, 1.2, 1.10, 2, that is numeric by
        ' dot-separated part: 1.10, with parts 1 and 10, follows 1.2, with parts 1 and 2.
        For Each number In {"2", "1.10", "1.2"}
            NewEntity(cn, "Capability", number, "Name " & number)
        Next
        Call New Entity(New Dictionary(Of String, Object) From {{"entityType", "Capability"}, {"Number", "1"}}, cn).CreateRecord()

        Dim list As New ListEntity("Capability", cn)
        Assert.Equal({"1", "1.2", "1.10", "2"}, list.Select(Function(e) CStr(e.properties("Number"))))
        Assert.Equal("", CStr(list(0).properties("Name")))
        Assert.Equal(0, list.version)
        ' IncrementVersion returns the new version and stores it, since a fresh ListEntity reads 1
        ' as well.
        Assert.Equal(1, list.IncrementVersion())
        Assert.Equal(1, list.version)
        Assert.Equal(1, New ListEntity("Capability", cn).version)

        NewEntity(cn, "Capability", "3", "Later")
        ' A list that is already built does not see later records until GenerateList runs again.
        list.GenerateList()
        Assert.Equal(5, list.Count)

        Dim ex = Assert.Throws(Of ApplicationException)(Function() New ListEntity("NoSuchType", cn))
        Assert.StartsWith("Error generating ListEntity:", ex.Message)
    End Sub

    <Fact>
    Sub DiagramsAreSavedReadAndRemoved()
        Dim parent As Entity = NewEntity(cn, "Capability", "1", "Parent")
        Dim record As Entity = NewEntity(cn, "Capability", "1.1", "Record")
        record.ComprisedByParent(parent.properties("ID"))
        Dim diagram As Byte() = {1, 2, 3, 250}

        record.SaveDiagram(New MemoryStream(diagram), "Context")
        ' The indexer tells whether a diagram of that type is stored for the record; an unknown
        ' type is expected to throw rather than answer False.
        Assert.True(record("Context"))
        Assert.False(parent("Context"))
        Dim written As New MemoryStream
        record.GetDiagram(New BinaryWriter(written), "Context")
        Assert.Equal(diagram, written.ToArray())
        Assert.Equal(2, New ListEntity("Capability", cn).Count)
        Assert.Equal("Record", parent.rels("Capability").Single()("Name"))

        record.RemoveDiagram("Context")
        Assert.False(record("Context"))
        Dim ex = Assert.Throws(Of Exception)(Function() record("NoSuchType"))
        Assert.StartsWith("Error getting diagram:", ex.Message)
    End Sub

    <Fact>
    Sub EntitiesCompareByIDAndSortByNumber()
        Dim a As Entity = NewEntity(cn, "Capability", "2", "A")
        Dim b As Entity = NewEntity(cn, "Capability", "1.2", "B")
        Dim c As Entity = NewEntity(cn, "Capability", "1.10", "C")
        Dim sameAsA As Entity = Reread(a)

        Assert.True(a = sameAsA)
        Assert.True(a.Equals(sameAsA))
        Assert.True(a <> b)
        Assert.False(a = b)

        Dim list As New List(Of Entity) From {a, b, c}
        ' Unlike ListEntity, both this sort and the default one order Number as text: 1.10 comes
        ' before 1.2 because the third characters compare '1' before '2'.
        list.Sort(Entity.sortByNumber())
        Assert.Equal({"1.10", "1.2", "2"}, list.Select(Function(e) CStr(e.properties("Number"))))
        list = New List(Of Entity) From {a, b, c}
        list.Sort()
        Assert.Equal({"1.10", "1.2", "2"}, list.Select(Function(e) CStr(e.properties("Number"))))
    End Sub
End Class
