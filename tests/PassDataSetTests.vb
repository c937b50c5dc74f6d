Imports System.Data
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports demo
Imports Xunit

Public Class PassDataSetTests

    ''' <summary>
    ''' Two rows, ann with password 1234 and bob with 42, which is the exact data AssertTwoUsers
    ''' expects after any round trip.
    ''' </summary>
    Private Shared Function TwoUsers() As PassDataSet
        Dim ds As New PassDataSet()
        ds.Passes.AddpassRow("ann", 1234)
        ds.Passes.AddpassRow("bob", 42)
        Return ds
    End Function

    ''' <summary>
    ''' The same two rows in a typed table that belongs to no set, for the tests that serialize the
    ''' table alone.
    ''' </summary>
    Private Shared Function TwoUsersAlone() As PassDataSet.passDataTable
        Dim table As New PassDataSet.passDataTable()
        table.AddpassRow("ann", 1234)
        table.AddpassRow("bob", 42)
        Return table
    End Function

    ''' <summary>
    ''' Checks the count and looks up each password by user name, so a round trip must keep both
    ''' rows and the lookup by key.
    ''' </summary>
    Private Shared Sub AssertTwoUsers(table As PassDataSet.passDataTable)
        Assert.Equal(2, table.Count)
        Assert.Equal(1234, table.FindByuser("ann").Password)
        Assert.Equal(42, table.FindByuser("bob").Password)
    End Sub

    ' J1
    <Fact>
    Public Sub KeepsUserRecords()
        Dim ds = TwoUsers()
        Dim row = ds.Passes.NewpassRow()
        row.UserName = "cat"
        ' cat gets a null password and the table accepts it, while the next test shows a row
        ' without a user name is refused.
        row.SetpassNull()
        ds.Passes.AddpassRow(row)
        Assert.Equal(3, ds.Passes.Count)
        ' Rows keep the order they were added in, both by index and when enumerated.
        Assert.Equal("bob", ds.Passes(1).UserName)
        Dim names As New List(Of String)
        For Each r As PassDataSet.passRow In ds.Passes
            names.Add(r.UserName)
        Next
        Assert.Equal({"ann", "bob", "cat"}, names)
        Assert.True(ds.Passes.FindByuser("cat").IspassNull())
        Assert.False(ds.Passes.FindByuser("ann").IspassNull())
        ' A user name that is not present gives Nothing rather than an exception.
        Assert.Null(ds.Passes.FindByuser("dan"))
        ds.Passes.RemovepassRow(ds.Passes.FindByuser("ann"))
        Assert.Null(ds.Passes.FindByuser("ann"))
        Assert.Equal(2, ds.Passes.Count)
    End Sub

    <Fact>
    Public Sub EnforcesTheRulesOfARecord()
        Dim ds = TwoUsers()
        ' A second "ann" breaks the uniqueness of user, and a fresh row with no user name breaks
        ' its not-null rule, while pass may be null.
        Assert.Throws(Of ConstraintException)(Sub() ds.Passes.AddpassRow("ann", 1))
        Assert.Throws(Of NoNullAllowedException)(Sub() ds.Passes.AddpassRow(ds.Passes.NewpassRow()))
        Dim row = ds.Passes.NewpassRow()
        row.UserName = "cat"
        ds.Passes.AddpassRow(row)
        ' Reading Password while pass is null throws instead of returning a default, so callers
        ' check IspassNull first, as KeepsUserRecords does.
        Assert.Throws(Of StrongTypingException)(Function() row.Password)
    End Sub

    ' J2
    <Fact>
    Public Sub RaisesRowEventsInTurn()
        Dim ds As New PassDataSet()
        Dim seen As New List(Of String)
        AddHandler ds.Passes.passRowChanging, Sub(s, e) seen.Add("Changing " & e.Action.ToString() & " " & e.Row.UserName)
        AddHandler ds.Passes.passRowChanged, Sub(s, e) seen.Add("Changed " & e.Action.ToString() & " " & e.Row.UserName)
        AddHandler ds.Passes.passRowDeleting, Sub(s, e) seen.Add("Deleting " & e.Action.ToString() & " " & e.Row.UserName)
        ' Leaves out the user name because a deleted row's current values can no longer be read.
        AddHandler ds.Passes.passRowDeleted, Sub(s, e) seen.Add("Deleted " & e.Action.ToString())
        Dim row = ds.Passes.AddpassRow("ann", 1)
        row.Password = 2
        ds.Passes.RemovepassRow(row)
        ' Adding and changing each raise Changing before Changed with the action named, and
        ' removal raises Deleting then Deleted.
        Assert.Equal({"Changing Add ann", "Changed Add ann", "Changing Change ann", "Changed Change ann",
                      "Deleting Delete ann", "Deleted Delete"}, seen)
    End Sub

    ' J3
    <Fact>
    Public Sub ClonesAndCopies()
        Dim ds = TwoUsers()
        Dim clone = CType(ds.Clone(), PassDataSet)
        ' Clone copies structure only: there are no rows, yet the clone still takes new ones.
        Assert.Equal(0, clone.Passes.Count)
        clone.Passes.AddpassRow("cat", 7)
        ' The clone's typed column properties must be its own column objects, not the source's,
        ' and Copy below must keep both rows as well.
        Assert.Same(clone.Passes.Columns("user"), clone.Passes.userColumn)
        Dim copy = CType(ds.Copy(), PassDataSet)
        AssertTwoUsers(copy.Passes)
        Assert.Same(copy.Passes.Columns("pass"), copy.Passes.passColumn)
        ' Cloning the table alone behaves the same way: it is empty and both typed columns are
        ' rebound.
        Dim table = CType(ds.Passes.Clone(), PassDataSet.passDataTable)
        Assert.Equal(0, table.Count)
        Assert.Same(table.Columns("user"), table.userColumn)
        Assert.Same(table.Columns("pass"), table.passColumn)
    End Sub

    ' J4
    <Fact>
    Public Sub WritesAndReadsXmlWithSchema()
        Dim xml As New StringWriter()
        TwoUsers().WriteXml(xml, XmlWriteMode.WriteSchema)
        Dim back As New PassDataSet()
        back.ReadXml(New StringReader(xml.ToString()))
        AssertTwoUsers(back.Passes)
    End Sub

    ''' <summary>
    ''' Writes value to a string and reads it back with the same serializer, giving a new instance
    ''' of T.
    ''' </summary>
    Private Shared Function XmlRoundTrip(Of T)(value As T) As T
        Dim serializer As New XmlSerializer(GetType(T))
        Dim xml As New StringWriter()
        serializer.Serialize(xml, value)
        Return CType(serializer.Deserialize(New StringReader(xml.ToString())), T)
    End Function

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub GoesThroughXmlSerializer(mode As SchemaSerializationMode)
        Dim ds = TwoUsers()
        ' Runs once with the schema written into the output and once without it, and either way
        ' both rows must come back.
        ds.SchemaSerializationMode = mode
        AssertTwoUsers(XmlRoundTrip(ds).Passes)
    End Sub

    <Fact>
    Public Sub GoesThroughXmlSerializerAsATableAlone()
        AssertTwoUsers(XmlRoundTrip(TwoUsersAlone()))
    End Sub

    ' J5
    Private Shared Function BinaryRoundTrip(Of T)(value As T) As T
        Dim formatter As New BinaryFormatter()
        Using stream As New MemoryStream()
            formatter.Serialize(stream, value)
            ' Serialize leaves the stream at its end, so it is rewound to let Deserialize read
            ' from the first byte.
            stream.Position = 0
            Return CType(formatter.Deserialize(stream), T)
        End Using
    End Function

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub GoesThroughBinaryFormatter(mode As SchemaSerializationMode)
        Dim ds = TwoUsers()
        ds.SchemaSerializationMode = mode
        AssertTwoUsers(BinaryRoundTrip(ds).Passes)
    End Sub

    <Fact>
    Public Sub GoesThroughBinaryFormatterAsATableAlone()
        AssertTwoUsers(BinaryRoundTrip(TwoUsersAlone()))
    End Sub
End Class
