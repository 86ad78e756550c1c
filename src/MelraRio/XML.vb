''' <summary>
''' XmlSerializer helpers. NewSerialize gives the bytes that FnCompile gzips into Config.bin and
''' that /RunAfterList= carries as hex; NewDeSerialize reads them back.
''' </summary>
Public Class XML
    Public Shared Function NewSerialize(obj As Object, Optional indent As Boolean = False) As Byte()
        Using ms As New IO.MemoryStream
            Using xw As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(ms, New System.Xml.XmlWriterSettings With {.Indent = indent, .Encoding = New Text.UTF8Encoding(False)})
                Dim xs As New XmlSerializer(obj.GetType)
                xs.Serialize(xw, obj)
            End Using
            Return ms.ToArray
        End Using
    End Function
    Public Shared Function NewDeSerialize(Of T)(bytes As Byte()) As T
        Using ms As New IO.MemoryStream(bytes)
            Dim xs As New XmlSerializer(GetType(T))
            Return CType(xs.Deserialize(ms), T)
        End Using
    End Function
    Public Shared Function NewSerializeToText(obj As Object, indent As Boolean) As String
        Return Text.Encoding.UTF8.GetString(NewSerialize(obj, indent))
    End Function
End Class
