Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Web.Http

Namespace Global.RnDSuiteBackend.Controllers
Public Class TimeZoneController
    Inherits BaseController

    ''' <summary>
    ''' Lists the zones known to the operating system of the server, not a fixed list.
    ''' </summary>
    <HttpGet()>
    Public Function AvailableTimeZones() As IEnumerable(Of TimeZoneDto)
        Try
            Return GetAvailableTimeZones()
        Catch ex As Exception
            Throw
        End Try
    End Function

    <HttpGet()>
    Public Function CorrespondentWindowsTimeZone(aIanaId As String) As TimeZoneInfo

        ' Takes an IANA id such as Europe/Paris and returns the TimeZoneInfo that the business
        ' layer maps it to.
        Return CreateUnitOfWork.TimeZone.ConvertToWindowsTimeZone(aIanaId)

    End Function

    Private Function GetAvailableTimeZones() As IEnumerable(Of TimeZoneDto)
        Dim availableTimeZones As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo) = TimeZoneInfo.GetSystemTimeZones()

        ' Select is deferred, so the projection runs when the result is enumerated for
        ' serialization, once per zone, copying Id and DisplayName.
        Return availableTimeZones.Select(
            Function(aTimeZoneInfo) New TimeZoneDto With {.TimeZoneDisplayName = aTimeZoneInfo.DisplayName, .TimeZoneId = aTimeZoneInfo.Id})
    End Function

    ''' <summary>
    ''' Sends only an id and display-name pair to the client, not the full TimeZoneInfo.
    ''' </summary>
    Public Class TimeZoneDto
        Public Property TimeZoneId As String
        Public Property TimeZoneDisplayName As String
    End Class
End Class
End Namespace
