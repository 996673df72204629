Imports DralaRiaSuiteBackend
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Namespace Global.RnDSuiteBackend
''' <summary>
''' Converter for returning customized date/time
''' </summary>
Public Class JsonCustomDateConverter
    Inherits DateTimeConverterBase
    Private ReadOnly mDateFormat As String
    Private ReadOnly mTimeZoneInfo As TimeZoneInfo

    Sub New(aDateFormat As String, aTimeZoneInfo As TimeZoneInfo)
        mDateFormat = aDateFormat
        mTimeZoneInfo = aTimeZoneInfo
    End Sub

    ''' <summary>
    ''' Exact type match: DateTimeOffset and all other types are left to the serializer's default
    ''' handling.
    ''' </summary>
    Public Overrides Function CanConvert(aType As Type) As Boolean
        Return aType Is GetType(DateTime)
    End Function

    ''' <summary>
    ''' Writes/serializes date using customized format
    ''' </summary>
    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        ' Local values are shifted to UTC first. Utc and Unspecified values go straight to
        ' ConvertTimeFromUtc, which treats Unspecified as UTC. For example, 10:00 Local on a UTC+2
        ' server becomes 08:00 UTC, then 03:00 in a UTC-5 zone, before mDateFormat is applied.
        Dim lDate As DateTime = Convert.ToDateTime(value)
        If lDate.Kind = DateTimeKind.Local Then lDate = lDate.ToUniversalTime()
        writer.WriteValue(TimeZoneInfo.ConvertTimeFromUtc(lDate, mTimeZoneInfo).ToString(mDateFormat))
        writer.Flush()
    End Sub

    ''' <summary>
    ''' Reading/deserializing is not supported
    ''' </summary>
    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Throw New NotImplementedException()
    End Function

End Class
End Namespace
