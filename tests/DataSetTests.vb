''' <summary>
''' Exercises the typed testDataSet with xUnit: its Employees and WorkingDays tables, the
''' FK_WorkingDays_Employees relation between them, schema constraints, typed row events, cloning
''' and copying, and XML and binary round trips. Sample builds a fixture of two employees and three
''' working days. AssertSample checks any set that should hold exactly that fixture. Days flattens
''' an employee's child rows into one comma-separated string for comparison. Each test builds its
''' own data set, so no state passes between tests.
''' </summary>
Public Class DataSetTests
    ' Ann works on Monday and Tuesday, Bob on Friday.
    Private Shared Function Sample() As testDataSet
        Dim data As New testDataSet()
        Dim ann = data.Employees.AddEmployeesRow("1", "Ann")
        Dim bob = data.Employees.AddEmployeesRow("2", "Bob")
        data.WorkingDays.AddWorkingDaysRow(ann, "Monday")
        data.WorkingDays.AddWorkingDaysRow(ann, "Tuesday")
        data.WorkingDays.AddWorkingDaysRow(bob, "Friday")
        Return data
    End Function

    Private Shared Function Days(employee As testDataSet.EmployeesRow) As String
        ' Joins the days in the order GetWorkingDaysRows returns them, which AssertSample expects
        ' to be the order they were added ("Monday,Tuesday" for Ann); an employee with no days
        ' yields an empty string.
        Return String.Join(",", employee.GetWorkingDaysRows().Select(Function(day) day.WorkingDay))
    End Function

    ' The typed tables, their rows and the relation are all there.
    Private Shared Sub AssertSample(data As testDataSet)
        Assert.Equal(2, data.Employees.Count)
        Assert.Equal("Ann", data.Employees.FindByID("1").Name)
        Assert.Equal("Monday,Tuesday", Days(data.Employees.FindByID("1")))
        ' WorkingDays index 2 is the third row added, Bob's Friday, so this walks from a child row
        ' up to its parent through the relation.
        Assert.Equal("Bob", data.WorkingDays(2).EmployeesRow.Name)
        ' A relation missing under this name comes back as Nothing and fails here.
        Assert.NotNull(data.Relations("FK_WorkingDays_Employees"))
    End Sub

    <Fact>
    Public Sub RecordsEmployeesAndTheirWorkingDays()
        Dim data As New testDataSet()
        Dim ann = data.Employees.AddEmployeesRow("1", "Ann")
        ' This is the second way to add a row: NewEmployeesRow gives a detached row whose fields
        ' are set before AddEmployeesRow(row) attaches it, unlike the value overload used for Ann.
        Dim bob = data.Employees.NewEmployeesRow()
        bob.ID = "2"
        bob.Name = "Bob"
        data.Employees.AddEmployeesRow(bob)
        data.WorkingDays.AddWorkingDaysRow(ann, "Monday")
        Dim friday = data.WorkingDays.NewWorkingDaysRow()
        ' Assigning the parent row writes the parent's key into the child's ID column, as the
        ' later check on friday.ID shows.
        friday.EmployeesRow = bob
        friday.WorkingDay = "Friday"
        data.WorkingDays.AddWorkingDaysRow(friday)

        Assert.Same(bob, data.Employees.FindByID("2"))
        ' FindByID returns Nothing for an absent key rather than throwing.
        Assert.Null(data.Employees.FindByID("3"))
        Assert.Equal("2", friday.ID)
        Assert.Equal("Monday", Days(ann))
        Assert.Same(bob, Assert.Single(bob.GetWorkingDaysRows()).EmployeesRow)
    End Sub

    <Fact>
    Public Sub RemovesAnEmployeeOrAWorkingDayAndKeepsTheDaysOfARemovedEmployee()
        Dim data = Sample()
        Dim ann = data.Employees.FindByID("1")
        ' Remove drops the row at once, so Ann's only remaining day is Tuesday.
        data.WorkingDays.RemoveWorkingDaysRow(ann.GetWorkingDaysRows()(0))
        Assert.Equal("Tuesday", Days(ann))

        ' Removing the parent leaves its child rows in place: the table still holds Ann's Tuesday
        ' and Bob's Friday, and Tuesday keeps ID "1" but has no parent to navigate to.
        data.Employees.RemoveEmployeesRow(ann)
        Assert.Null(data.Employees.FindByID("1"))
        Assert.Equal(2, data.WorkingDays.Count)
        Assert.Equal("1", data.WorkingDays(0).ID)
        Assert.Null(data.WorkingDays(0).EmployeesRow)
    End Sub

    <Fact>
    Public Sub SchemaRulesRefuseABadRow()
        Dim data = Sample()
        Dim employees = data.Employees
        ' Reusing key "1" breaks the uniqueness of ID.
        Assert.Throws(Of ConstraintException)(Sub() employees.AddEmployeesRow("1", "Eve"))
        Assert.Throws(Of NoNullAllowedException)(Sub() employees.AddEmployeesRow(Nothing, "Eve"))
        Assert.Throws(Of NoNullAllowedException)(Sub() employees.AddEmployeesRow("3", Nothing))
        ' 51 characters are refused while the 50-character name below is accepted, so Name holds
        ' at most 50; WorkingDay has the same limit.
        Assert.Throws(Of ArgumentException)(Sub() employees.AddEmployeesRow("3", New String("x"c, 51)))
        Dim ann = employees.FindByID("1")
        ' A day without a parent row is refused as a null, so every working day must name an
        ' employee.
        Assert.Throws(Of NoNullAllowedException)(Sub() data.WorkingDays.AddWorkingDaysRow(Nothing, "Monday"))
        Assert.Throws(Of NoNullAllowedException)(Sub() data.WorkingDays.AddWorkingDaysRow(ann, Nothing))
        Assert.Throws(Of ArgumentException)(Sub() data.WorkingDays.AddWorkingDaysRow(ann, New String("x"c, 51)))
        employees.AddEmployeesRow("3", New String("x"c, 50))
        ' Only the 50-character row went in; none of the refused adds left a row behind in either
        ' table.
        Assert.Equal(3, employees.Count)
        Assert.Equal(3, data.WorkingDays.Count)
    End Sub

    <Fact>
    Public Sub RaisesTheTypedRowEvents()
        Dim data As New testDataSet()
        Dim seen As New List(Of String)
        AddHandler data.Employees.EmployeesRowChanging, Sub(s, e) seen.Add("Changing " & e.Action.ToString() & " " & e.Row.Name)
        AddHandler data.Employees.EmployeesRowChanged, Sub(s, e) seen.Add("Changed " & e.Action.ToString() & " " & e.Row.Name)
        AddHandler data.Employees.EmployeesRowDeleting, Sub(s, e) seen.Add("Deleting " & e.Action.ToString() & " " & e.Row.Name)
        ' The Deleted handlers log only the action, because the row they receive has already been
        ' deleted.
        AddHandler data.Employees.EmployeesRowDeleted, Sub(s, e) seen.Add("Deleted " & e.Action.ToString())
        AddHandler data.WorkingDays.WorkingDaysRowChanging, Sub(s, e) seen.Add("Changing " & e.Action.ToString() & " " & e.Row.WorkingDay)
        AddHandler data.WorkingDays.WorkingDaysRowChanged, Sub(s, e) seen.Add("Changed " & e.Action.ToString() & " " & e.Row.WorkingDay)
        AddHandler data.WorkingDays.WorkingDaysRowDeleting, Sub(s, e) seen.Add("Deleting " & e.Action.ToString() & " " & e.Row.WorkingDay)
        AddHandler data.WorkingDays.WorkingDaysRowDeleted, Sub(s, e) seen.Add("Deleted " & e.Action.ToString())

        Dim ann = data.Employees.AddEmployeesRow("1", "Ann")
        Dim monday = data.WorkingDays.AddWorkingDaysRow(ann, "Monday")
        ' Monday is deleted before Ann, so Ann has no child rows when she goes and the expected
        ' list holds just these eight entries.
        monday.Delete()
        ann.Delete()

        ' Each add raises Changing then Changed with action Add, and each Delete raises Deleting
        ' then Deleted with action Delete.
        Assert.Equal({"Changing Add Ann", "Changed Add Ann", "Changing Add Monday", "Changed Add Monday",
                      "Deleting Delete Monday", "Deleted Delete", "Deleting Delete Ann", "Deleted Delete"}, seen)
    End Sub

    <Fact>
    Public Sub CloneAndCopyKeepTheTypedTablesAndTheRelation()
        Dim data = Sample()
        ' Clone returns a typed set with the tables and relation but no rows, so rows added to it
        ' still link through GetWorkingDaysRows.
        Dim clone = Assert.IsType(Of testDataSet)(data.Clone())
        Assert.Equal(0, clone.Employees.Count)
        clone.Employees.AddEmployeesRow("1", "Ann")
        clone.WorkingDays.AddWorkingDaysRow(clone.Employees.FindByID("1"), "Monday")
        Assert.Equal("Monday", Days(clone.Employees(0)))
        ' Copy carries the rows as well, so it must pass the same checks as the fixture.
        AssertSample(Assert.IsType(Of testDataSet)(data.Copy()))

        ' Table-level Clone and Copy return the typed table class, and its column properties refer
        ' to the new table's own columns.
        Dim employees = Assert.IsType(Of testDataSet.EmployeesDataTable)(data.Employees.Clone())
        Assert.Equal(0, employees.Count)
        Assert.Same(employees.IDColumn, employees.Columns("ID"))
        Dim copied = Assert.IsType(Of testDataSet.EmployeesDataTable)(data.Employees.Copy())
        Assert.Equal("Bob", copied.FindByID("2").Name)
        Dim workingDays = Assert.IsType(Of testDataSet.WorkingDaysDataTable)(data.WorkingDays.Copy())
        Assert.Equal("Friday", workingDays(2).WorkingDay)
        Assert.Same(workingDays.WorkingDayColumn, workingDays.Columns("WorkingDay"))
    End Sub

    <Fact>
    Public Sub SavesToAndLoadsFromAnXmlFile()
        ' GetTempFileName creates an empty file that WriteXml then overwrites; the Finally block
        ' deletes it even when an assertion fails.
        Dim path = IO.Path.GetTempFileName()
        Try
            Sample().WriteXml(path)
            ' The file is read into a new typed set, which must then hold the whole fixture,
            ' relation included.
            Dim loaded As New testDataSet()
            loaded.ReadXml(path)
            AssertSample(loaded)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub ExchangesThroughXmlSerializer(mode As SchemaSerializationMode)
        Dim data = Sample()
        ' Both modes run, so the set must round-trip whether or not its schema travels with the
        ' data.
        data.SchemaSerializationMode = mode
        Dim serializer As New XmlSerializer(GetType(testDataSet))
        Dim buffer As New StringWriter()
        serializer.Serialize(buffer, data)
        AssertSample(CType(serializer.Deserialize(New StringReader(buffer.ToString())), testDataSet))
    End Sub

    <Fact>
    Public Sub XmlSchemaExporterRunsTheSchemaProviders()
        Dim importer As New XmlReflectionImporter()
        Dim schemas As New XmlSchemas()
        Dim exporter As New XmlSchemaExporter(schemas)
        ' Importing and then exporting each type makes the exporter run its schema provider, which
        ' adds the elements inspected below.
        For Each type In {GetType(testDataSet), GetType(testDataSet.EmployeesDataTable), GetType(testDataSet.WorkingDaysDataTable)}
            exporter.ExportTypeMapping(importer.ImportTypeMapping(type))
        Next
        Dim elements = schemas.Cast(Of XmlSchema)().SelectMany(Function(schema) schema.Items.OfType(Of XmlSchemaElement)())
        ' Finds the first exported element with that name across all schemas and returns its
        ' inline complex type.
        Dim complexType = Function(name As String) CType(elements.First(Function(element) element.Name = name).SchemaType, XmlSchemaComplexType)

        ' The data set's complex type opens with a sequence whose first item is an xs:any bound to
        ' the data set's namespace.
        Dim any = CType(CType(complexType("testDataSet").Particle, XmlSchemaSequence).Items(0), XmlSchemaAny)
        Assert.Equal("http://tempuri.org/testDataSet.xsd", any.Namespace)
        For Each name In {"EmployeesDataTable", "WorkingDaysDataTable"}
            Dim attributes = complexType(name).Attributes.Cast(Of XmlSchemaAttribute)()
            ' Each table's type carries a tableTypeName attribute fixed to that table's class
            ' name.
            Assert.Equal(name, attributes.Single(Function(attribute) attribute.Name = "tableTypeName").FixedValue)
        Next
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub ExchangesThroughBinaryFormatter(mode As SchemaSerializationMode)
        Dim data = Sample()
        data.SchemaSerializationMode = mode
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim stream As New MemoryStream()
        formatter.Serialize(stream, data)
        ' The set and then a lone table go into one stream, and they are read back in that same
        ' order after rewinding to position 0.
        formatter.Serialize(stream, data.Employees)
        stream.Position = 0
        AssertSample(CType(formatter.Deserialize(stream), testDataSet))
        Dim employees = CType(formatter.Deserialize(stream), testDataSet.EmployeesDataTable)
        Assert.Equal("Bob", employees.FindByID("2").Name)
        ' The deserialized table's typed column property refers to the column in its own Columns
        ' collection.
        Assert.Same(employees.NameColumn, employees.Columns("Name"))
    End Sub
End Class
