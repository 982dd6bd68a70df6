''' <summary>
''' Loads the table file named first if present, overwrites entries from key=value arguments, saves
''' it back, and prints each entry.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim table As New XmlSerializableHashtable()
        If File.Exists(args(0)) Then table.ReadXml(args(0))
        For Each setting In args.Skip(1)
            ' The limit of 2 keeps later '=' in the value: "a=b=c" gives key "a" and value "b=c".
            Dim parts = setting.Split("="c, 2)
            table(parts(0)) = parts(1)
        Next
        table.WriteXml(args(0))
        For Each entry As DictionaryEntry In table
            Console.WriteLine($"{entry.Key}={entry.Value}")
        Next
    End Sub
End Module
