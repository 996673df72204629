' Base for Json.NET converters that choose the object to build from the JSON itself. ReadJson
' loads the whole JSON object, asks the subclass's Create for an empty instance, and then lets the
' serializer fill that instance from a new reader over the same loaded object. CanConvert accepts
' every type assignable to T, so one converter covers T and all its subtypes.
Imports DralaRiaSuiteBackend
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Reflection

Namespace Global.RnDSuiteBackend.JsonConverters
Public MustInherit Class JsonCreationConverter(Of T)
    Inherits JsonConverter

    Protected MustOverride Function Create(aObjectType As Type, aJObject As JObject) As T

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return GetType(T).IsAssignableFrom(objectType)
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        If reader.TokenType = JsonToken.Null Then
            Return Nothing
        Else
            ' The object is loaded once so that Create can inspect it and Populate can read it
            ' again.
            Dim loadedObject As JObject = JObject.Load(reader)
            Dim target As T = Create(objectType, loadedObject)
            ' Create gives Nothing for an object of no known type, which then stays Nothing.
            If target Is Nothing Then Return Nothing
            serializer.Populate(loadedObject.CreateReader(), target)
            Return target
        End If
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        Throw New NotImplementedException()
    End Sub
End Class
End Namespace
