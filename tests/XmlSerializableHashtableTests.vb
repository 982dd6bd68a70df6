''' <summary>
''' Checks that the table survives a save and load through a file with its key and value types kept,
''' that bad paths and repeated keys throw, and that it reads back correctly as a member inside an
''' XmlSerializer graph. Each test gets its own temporary file, which is deleted on disposal.
''' </summary>
Public Class XmlSerializableHashtableTests
    Implements IDisposable
    ''' <summary>
    ''' GetTempFileName already creates the file, empty, so only Dispose has to remove it.
    ''' </summary>
    Private ReadOnly fileName As String = Path.GetTempFileName()

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(fileName)
    End Sub

    <Fact>
    Sub SavedTableLoadsWithItsEntriesAndTypes()
        Dim table As New XmlSerializableHashtable From {{"one", 1}, {2, 2.5}, {"none", Nothing}, {"holder", New Holder With {.Name = "n"}}}
        table.WriteXml(fileName)
        Dim loaded As New XmlSerializableHashtable()
        loaded.ReadXml(fileName)
        Assert.Equal(4, loaded.Count)
        Assert.Equal(Of Object)(1, loaded("one"))
        Assert.Equal(Of Object)(2.5, loaded(2))
        Assert.Null(loaded("none"))
        Assert.Equal(Of Object)("n", loaded("holder").Name)
        ' Each entry must be written as its own element on a line of its own, giving one such line
        ' per entry.
        Assert.Equal(4, File.ReadAllLines(fileName).Count(Function(line) line = "<KeyValuePair>"))
    End Sub

    <Fact>
    Sub SaveAndLoadThrowOnBadFilesAndRepeatedKeysAndKeepEmptyTable()
        Dim table As New XmlSerializableHashtable()
        Assert.Throws(Of DirectoryNotFoundException)(Sub() table.WriteXml(Path.Combine(fileName & ".missing", "x.xml")))
        Assert.Throws(Of FileNotFoundException)(Sub() table.ReadXml(fileName & ".missing"))
        table.WriteXml(fileName)
        table.ReadXml(fileName)
        Assert.Empty(table)
        table.Add("key", 1)
        table.WriteXml(fileName)
        ' The table still holds "key", so loading adds a second "key" and fails; ReadXml adds to
        ' the existing entries rather than replacing them.
        Assert.Throws(Of ArgumentException)(Sub() table.ReadXml(fileName))
    End Sub

    ''' <summary>
    ''' Table members sit between plain members, with an empty table and another table in between,
    ''' so After only survives if reading each table stops exactly at its own end tag.
    ''' </summary>
    Public Class Holder
        Public Name As String
        Public Table As XmlSerializableHashtable
        Public Empty As XmlSerializableHashtable
        Public Other As XmlSerializableHashtable
        Public After As String
    End Class

    <Fact>
    Sub TableMembersKeepWhatFollowsThem()
        Dim serializer As New XmlSerializer(GetType(Holder))
        Dim text As New StringWriter()
        serializer.Serialize(text, New Holder With {.Name = "n", .Empty = New XmlSerializableHashtable(), .After = "after!",
            .Table = New XmlSerializableHashtable From {{"alpha", 1}, {3, 4.5}, {"beta", "two"}},
            .Other = New XmlSerializableHashtable From {{7, True}}})
        Dim copy As Holder = serializer.Deserialize(New StringReader(text.ToString()))
        Assert.Equal("n", copy.Name)
        Assert.Equal(3, copy.Table.Count)
        Assert.Equal(Of Object)(1, copy.Table("alpha"))
        Assert.Equal(Of Object)(4.5, copy.Table(3))
        Assert.Equal(Of Object)("two", copy.Table("beta"))
        Assert.Empty(copy.Empty)
        Assert.Equal(Of Object)(True, copy.Other(7))
        Assert.Equal("after!", copy.After)
    End Sub
End Class
