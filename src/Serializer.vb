Imports System.IO
Imports System.Xml.Serialization


Public Class Serializer

    '--------------------------------------------------------------------------
    ' Utility to :
    ' serialize an object to a file
    ' deserialize an object from a file
    ' serialize an object to an xml string
    '--------------------------------------------------------------------------
    Sub serializeObject(ByVal sFileName As String, ByVal o As Object)

        ' Create the serializer for the object's type before the file is opened, so a type it
        ' cannot handle leaves the file as it was
        Dim x As New XmlSerializer(o.GetType)
        ' o must not be Nothing, since its runtime type picks the serializer, and that type needs
        ' a public parameterless constructor.

        ' Open a file to write the serialized data to, and write the object
        Dim sw As New StreamWriter(sFileName)
        Try
            x.Serialize(sw, o)
        Finally
            ' Close the file, even when writing failed.
            sw.Close()
        End Try

    End Sub

    '--------------------------------------------------------------------------
    ' To restore:
    ' This generic method creates a deserializer for the type of the object
    ' passed in and passes back the object read from the file.
    '--------------------------------------------------------------------------
    Sub deSerializeObject(ByVal sFileName As String, ByRef o As Object)


        ' Create the serializer for the object's type
        Dim deserializer As New XmlSerializer(o.GetType)

        ' Open a file
        Dim sr As New StreamReader(sFileName)

        ' Read the data and construct the element
        Try
            o = deserializer.Deserialize(sr)
        Finally
            ' Close the file, even when reading failed
            sr.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The XML declaration names UTF-16, because a StringWriter reports that encoding. o must not
    ''' be Nothing.
    ''' </summary>
    Function toXMLString(ByVal o As Object) As String

        Dim sw As New StringWriter
        Dim xmlString As String
        Dim x As New XmlSerializer(o.GetType)
        x.Serialize(sw, o)

        ' Close the writer.
        xmlString = sw.ToString
        sw.Close()

        Return xmlString

    End Function

End Class
