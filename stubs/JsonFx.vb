' Stand-in for JsonFx.Json (not served): hands on to Newtonsoft.Json.
Imports Newtonsoft.Json

Namespace JsonFx.Json
    Public Class JsonWriter
        Public Function Write(Value As Object) As String
            Return JsonConvert.SerializeObject(Value)
        End Function
    End Class

    Public Class JsonReader
        Public Function Read(Input As String) As Object
            ' Top-level arrays fail here, unlike JsonFx's reader.
            Return JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(Input, New Converters.ExpandoObjectConverter())
        End Function
    End Class
End Namespace
