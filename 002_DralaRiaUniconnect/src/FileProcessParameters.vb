Imports System.Runtime.Serialization
Imports PostSharp.Patterns.Diagnostics
Imports RnD.Common.TimeZone

''' <summary>
''' Public wire contract. The time zone travels as a plain string id and is resolved only when
''' converted to the internal form.
''' </summary>
<DataContract>
Public Class FileProcessParameters

    <DataMember>
    Public Data As Byte()

    <DataMember>
    Public FileName As String

    <DataMember>
    Public SourceFolderPath As String

    <DataMember>
    Public ParserName As String

    <DataMember>
    Public ConnectionName As String

    <DataMember>
    Public TimeZoneId As String

End Class

''' <summary>
''' Same fields as FileProcessParameters, except that TimeZoneId is already resolved against a
''' TimeZoneDatabase.
''' </summary>
<DataContract>
Public Class FileProcessParametersInternal

    <DataMember>
    Public Data As Byte()

    <DataMember>
    Public FileName As String

    <DataMember>
    Public SourceFolderPath As String

    <DataMember>
    Public ParserName As String

    <DataMember>
    Public ConnectionName As String

    <DataMember>
    Public TimeZoneId As TimeZoneId

    ''' <summary>
    ''' Returns a <see cref="FileProcessParametersInternal"/> initialized with the values of the given parameter.
    ''' </summary>
    ''' <param name="aFileProcessParamters">Input <see cref="FileProcessParameters"/>.</param>
    ''' <param name="aTimeZoneDatabase">A <see cref="TimeZoneDatabase"/> needed to convert the timzone id value of the <see cref="FileProcessParameters"/> into a <see cref="TimeZoneId"/>.</param>
    ''' <returns>A <see cref="FileProcessParametersInternal"/>.</returns>
    ''' <remarks>6895 - Added parsing of timeZoneId from machine client to the uniconnect service.</remarks>
    <Log>
    Public Shared Function FromFileProcessParamters(aFileProcessParamters As FileProcessParameters, aTimeZoneDatabase As TimeZoneDatabase) As FileProcessParametersInternal

        ' Data is assigned by reference, so both objects share one byte array. Only the time
        ' zone string is turned into a new TimeZoneId, and that conversion needs
        ' aTimeZoneDatabase.
        Return New FileProcessParametersInternal With {
            .ConnectionName = aFileProcessParamters.ConnectionName,
            .Data = aFileProcessParamters.Data,
            .FileName = aFileProcessParamters.FileName,
            .ParserName = aFileProcessParamters.ParserName,
            .SourceFolderPath = aFileProcessParamters.SourceFolderPath,
            .TimeZoneId = New TimeZoneId(aFileProcessParamters.TimeZoneId, aTimeZoneDatabase)
            }
    End Function

End Class
