''' <summary>
''' Tests how Entity makes, reads and deletes links, places records in a parent-child hierarchy, and
''' finds inputs and outputs across that hierarchy. Each test builds its records with NewEntity on
''' the connection in cn, then checks results through the entities' rels, properties and query
''' methods. xUnit makes a new instance for each Fact, so the field initializer gives every test its
''' own project database.
''' </summary>
Public Class LinkTests
    Private ReadOnly cn As String = NewProject().cnString

    ''' <summary>
    ''' Takes each link record's "Name" value in the collection's order; the Dictionary indexer
    ''' throws if a record has no "Name" key.
    ''' </summary>
    Private Shared Function Names(records As IEnumerable(Of Dictionary(Of String, String))) As String()
        Return records.Select(Function(r) r("Name")).ToArray()
    End Function

    <Fact>
    Sub LinksAreMadeReadAndDeleted()
        Dim capability As Entity = NewEntity(cn, "Capability", "1", "Capability")
        Dim requirement As Entity = NewEntity(cn, "SystemRequirement", "1", "Requirement")
        Dim input As Entity = NewEntity(cn, "Information", "1", "In")
        Dim output As Entity = NewEntity(cn, "Information", "2", "Out")

        Assert.True(capability.CreateLink("SystemRequirement", requirement.properties("ID")))
        ' Linking the same pair a second time returns False, so the pair stays linked once.
        Assert.False(capability.CreateLink("SystemRequirement", requirement.properties("ID")))
        Assert.True(capability.CreateLink("Input", input.properties("ID")))
        Assert.True(capability.CreateLink("Output", output.properties("ID")))

        ' The keys are sorted so the check doesn't depend on dictionary order; rels also holds a
        ' "Capability" key, which no CreateLink call here made.
        Assert.Equal({"Capability", "Input", "Output", "SystemRequirement"}, capability.rels.Keys.OrderBy(Function(k) k))
        Assert.Equal({"Requirement"}, Names(capability.rels("SystemRequirement")))
        Assert.Equal({"In"}, Names(capability.rels("Input")))
        Assert.Equal({"Out"}, Names(capability.GetRelationships()("Output")))

        ' The DBNull name reads back as "" in rels.
        capability.UpdateRelationship("Input", New Dictionary(Of String, Object) From {{"ID", "99"}, {"Name", DBNull.Value}})
        Assert.Equal({"In", ""}, Names(capability.rels("Input")))
        capability.RemoveRelationship("Input", input.properties("ID"))
        Assert.Equal({""}, Names(capability.rels("Input")))
        ' The update and removal above changed only rels in memory, because reloading brings back
        ' the single stored "In" link.
        capability.RefreshLinks()
        Assert.Equal({"In"}, Names(capability.rels("Input")))

        Assert.Equal("Information", capability.DeleteLink("Input", input.properties("ID"), "Information"))
        Assert.Equal("Information", capability.DeleteLink("Output", output.properties("ID"), "Information"))
        Assert.Equal("SystemRequirement", capability.DeleteLink("SystemRequirement", requirement.properties("ID"), "SystemRequirement"))
        capability.RefreshLinks()
        ' The relationship keys stay after deletion, each mapped to an empty collection.
        Assert.All(capability.rels.Values, Sub(records) Assert.Empty(records))
    End Sub

    <Fact>
    Sub RecordsSitInAHierarchy()
        Dim top As Entity = NewEntity(cn, "Capability", "2.3", "Top")
        Dim first As Entity = NewEntity(cn, "Capability", "9", "First")
        Dim second As Entity = NewEntity(cn, "Capability", "10", "Second")
        Dim other As Entity = NewEntity(cn, "Capability", "5", "Other")

        ' After this, second is linked to top through ComprisedByParent, so First and Second are
        ' both children of Top.
        first.SetComprisedBy(top.properties("ID"))
        Assert.True(second.ComprisedByParent(top.properties("ID")))
        ' Linking a record under itself is refused.
        Assert.False(second.ComprisedByParent(second.properties("ID")))
        Assert.True(top.isTopNode)
        Assert.False(first.isTopNode)
        ' Each parent row holds ID, Number and Name as strings.
        Assert.Equal({CStr(top.properties("ID")), "2.3", "Top"}, first.GetParents().Single())
        Assert.Equal({"First", "Second"}, top.GetChildren("Comprises").Select(Function(e) CStr(e.properties("Name"))))

        Assert.False(second.isCopied())
        second.ComprisedByParent(other.properties("ID"))
        ' A record under two parents counts as copied.
        Assert.True(second.isCopied())
        Dim version As Integer = New ListEntity("Capability", cn).version
        ' Removing a parent link is expected to raise the Capability list's version by exactly
        ' one.
        second.DeleteComprisedByParent(other.properties("ID"))
        Assert.False(second.isCopied())
        Assert.Equal(version + 1, New ListEntity("Capability", cn).version)

        ' Children of 2.3 get its number plus their position, so First (9) becomes 2.3.1 and
        ' Second (10) becomes 2.3.2.
        top.Renumber("Capability", "Capability")
        first.RefreshProperties()
        second.RefreshProperties()
        Assert.Equal("2.3.1", CStr(first.properties("Number")))
        Assert.Equal("2.3.2", CStr(second.properties("Number")))
    End Sub

    <Fact>
    Sub InputsAndOutputsAreFoundThroughTheHierarchy()
        Dim top As Entity = NewEntity(cn, "Capability", "1", "Top")
        Dim child As Entity = NewEntity(cn, "Capability", "1.1", "Child")
        Dim grandchild As Entity = NewEntity(cn, "Capability", "1.1.1", "Grandchild")
        Dim own As Entity = NewEntity(cn, "Information", "1", "Own")
        Dim deep As Entity = NewEntity(cn, "Information", "2", "Deep")
        Dim middle As Entity = NewEntity(cn, "Information", "3", "Middle")
        own.UpdateRecord(New Dictionary(Of String, Object) From {{"chkTrigger", True}})
        child.ComprisedByParent(top.properties("ID"))
        grandchild.ComprisedByParent(child.properties("ID"))
        top.CreateLink("Input", own.properties("ID"))
        grandchild.CreateLink("Input", deep.properties("ID"))
        grandchild.CreateLink("Output", middle.properties("ID"))
        child.CreateLink("Input", middle.properties("ID"))

        ' Row layout is ID, Number, Name, the chkTrigger flag set above, "False", then Nothing.
        Assert.Equal({CStr(own.properties("ID")), "1", "Own", "True", "False", Nothing}, top.GetRelatedItems("Input").Single())
        ' An entity type without an Input relationship gives Nothing, not an empty list.
        Assert.Null(NewEntity(cn, "SystemRequirement", "1", "Requirement").GetRelatedItems("Input"))
        Assert.Equal("Information", top.GetChildTable("Input"))
        Assert.Equal("Capability", CStr(top.GetChildObject("Comprises")))

        Assert.True(top.IsInputToChild(deep.properties("ID")))
        ' Own is an input only to top itself, so no child has it as an input.
        Assert.False(top.IsInputToChild(own.properties("ID")))
        Assert.True(top.IsOutputFromChild(middle.properties("ID")))
        Assert.False(top.IsOutputFromChild(deep.properties("ID")))

        Dim inputs As New List(Of String())
        ' Fills the list it is given; index 2 of each row is the Name, and top's own input is left
        ' out.
        top.GetSubordinateInputs(inputs)
        Assert.Equal({"Deep", "Middle"}, inputs.Select(Function(i) i(2)))
    End Sub
End Class
