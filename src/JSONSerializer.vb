''' <summary>
''' Parses a JSON string into T by UTF-8 encoding it into a memory stream that
''' DataContractJsonSerializer reads, matching keys to T's field names.
''' </summary>
Public Class JSONSerializer(Of T)

    Public Shared Function DeSerialize(json As String) As T
        Using stream As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(json))
            Return New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(T)).ReadObject(stream)
        End Using
    End Function

End Class
