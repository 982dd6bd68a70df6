' Saves a Hashtable as XML and loads it back, storing each entry as a KeyValuePair element whose
' Key and Value children record the item's runtime type and hold its XmlSerializer output. The
' filename overloads open a reader or writer, hand it to the IXmlSerializable methods, and close
' it in Finally. Written to a file, the pairs sit at top level with no wrapper, so both sides use
' ConformanceLevel.Auto. Reading adds each pair to whatever the table already holds.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Public Class XmlSerializableHashtable
    Inherits Hashtable
    Implements IXmlSerializable

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(ByVal filename As String)
        Dim reader As XmlReader = Nothing
        Try
            ' Whitespace is skipped so the loop's NodeType tests and MoveToContent land on
            ' elements, not on indentation.
            Dim settings As XmlReaderSettings = New XmlReaderSettings()
            settings.IgnoreComments = True
            settings.IgnoreWhitespace = True
            settings.ConformanceLevel = ConformanceLevel.Auto
            reader = XmlReader.Create(filename, settings)

            Me.ReadXml(reader)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (reader Is Nothing) Then
                reader.Close()
            End If
            reader = Nothing
        End Try
    End Sub

    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        ' From a file the reader starts before any node, so this Read moves onto the first pair.
        ' From a wrapper element it steps inside, and a self-closing wrapper holds no pairs.
        Dim empty As Boolean = reader.IsEmptyElement
        reader.Read()
        If empty Then
            Return
        End If
        ' The loop ends at the enclosing end tag or at end of input, so it reads both a wrapped
        ' table and a bare file fragment; the Read after it consumes a wrapped table's end tag.
        While reader.NodeType <> System.Xml.XmlNodeType.EndElement AndAlso reader.NodeType <> System.Xml.XmlNodeType.None
            reader.ReadStartElement("KeyValuePair")
            ' The Type attribute sits on the Key element, so it is read before that element is
            ' consumed; Type.GetType resolves the written assembly-qualified name.
            Dim keyType As Type = Type.GetType(reader.GetAttribute("Type"))
            reader.ReadStartElement("Key")
            Dim keySerializer As XmlSerializer = New XmlSerializer(keyType)
            ' The serializer consumes its own root element, such as int for an Int32, which leaves
            ' the reader on the Key end tag.
            Dim key = keySerializer.Deserialize(reader)
            reader.ReadEndElement()
            Dim valueType As Type = Type.GetType(reader.GetAttribute("Type"))
            reader.ReadStartElement("Value")
            Dim valueSerializer As XmlSerializer = New XmlSerializer(valueType)
            Dim value = valueSerializer.Deserialize(reader)
            reader.ReadEndElement()
            reader.ReadEndElement()
            ' Hashtable.Add throws on a key that is already present, so a repeated key ends the
            ' load, and the pairs added before it stay in the table.
            Me.Add(key, value)
            ' Skips to the next pair's start tag or to the closing tag, which the loop condition
            ' tests.
            reader.MoveToContent()
        End While
        reader.Read()
    End Sub

    Public Sub WriteXml(ByVal filename As String)
        Dim writer As XmlWriter = Nothing

        Try
            Dim settings As XmlWriterSettings = New XmlWriterSettings()
            settings.Indent = True
            settings.IndentChars = "    "
            ' Auto lets the pairs be written as several top-level elements with no single root.
            settings.ConformanceLevel = ConformanceLevel.Auto
            writer = XmlWriter.Create(filename, settings)

            Me.WriteXml(writer)
        Catch ex As Exception
            Throw
        Finally
            If Not (writer Is Nothing) Then
                writer.Close()
            End If
            writer = Nothing
        End Try
    End Sub

    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        ' Pairs are written in the table's enumeration order, which Hashtable does not define.
        For Each key As Object In Me.Keys
            writer.WriteStartElement("KeyValuePair")
            writer.WriteStartElement("Key")
            Dim keyType As Type = key.GetType()
            ' For example, key "a" mapped to 5 gives a Key typed with String's assembly-qualified
            ' name holding a string element a, and a Value typed Int32 holding an int element 5.
            writer.WriteAttributeString("Type", keyType.AssemblyQualifiedName)
            Dim keySerializer As XmlSerializer = New XmlSerializer(keyType)
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()

            writer.WriteStartElement("Value")
            Dim value As Object = Me(key)
            ' A Nothing value has no runtime type, so it is written as a nil Object.
            Dim valueType As Type = If(value Is Nothing, GetType(Object), value.GetType())
            writer.WriteAttributeString("Type", valueType.AssemblyQualifiedName)
            Dim valueSerializer As XmlSerializer = New XmlSerializer(valueType)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
    End Sub

End Class
