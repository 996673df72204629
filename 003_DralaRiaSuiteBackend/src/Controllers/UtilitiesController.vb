Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Web.Http
Imports RnD.Common.Enums
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.EF.Common
Imports System.Net.Http
Imports System.Net
Imports System.IO
Imports System.Security.AccessControl
Imports RDnL.Logger
Imports RnD.Common.Utilities
Imports Ionic.Zip
Imports System.Web.Http.Controllers

Namespace Global.RnDSuiteBackend.Controllers
Public Class UtilitiesController
    Inherits BaseController

    <Filters.ActionExceptionMessage("GetCustomFunction")>
    Public Function GetCustomFunctions(objecttype As String) As List(Of CustomFunctionDTO)
        ' Custom functions are looked up by the objecttype string exactly as given.
        Return CreateUnitOfWork().CustomFunction.GetCustomFunctions(objecttype)
    End Function
    <Filters.ActionExceptionMessage("GetCustomFunctionByType")>
    Public Function GetCustomFunctionsByType(aCustomFunctionType As CustomFunctionType, Optional aInsertBlankFirstValue As Boolean = False, Optional aSkipBlankValue As Boolean = False) As List(Of CustomFunctionDTO)
        Return CreateUnitOfWork().CustomFunction.GetCustomFunctionsByType(aCustomFunctionType, aInsertBlankFirstValue, aSkipBlankValue)
    End Function

    <Filters.ActionExceptionMessage("GetUnits")>
    Public Function GetUnits() As List(Of String)
        ' This parameterless overload returns unit names as plain strings.
        Return CreateUnitOfWork().Utilities.GetUnits()
    End Function

    <Filters.ActionExceptionMessage("GetUnits")>
    Public Function GetUnits(aSpecificationId As Decimal?, aLocationId As Decimal?) As Interspec.Model.SpecificationUnits
        ' Web API picks this overload when aSpecificationId and aLocationId are supplied. Both may
        ' be Nothing and pass through unchanged, and the result is a SpecificationUnits object
        ' rather than a string list.
        Return CreateUnitOfWork().Utilities.GetUnits(aSpecificationId, aLocationId)
    End Function

    <Filters.ActionExceptionMessage("GetTimeBasedUnits")>
    Public Function GetTimeBasedUnits() As List(Of String)
        ' Returns the list produced by GetTimeAndCountBasedUnits.
        Return CreateUnitOfWork().Utilities.GetTimeAndCountBasedUnits()
    End Function

    <Filters.ActionExceptionMessage("GetCustomFunction")>
    Public Function GetBomUsages() As List(Of Interspec.Model.BomUsageDTO)
        Return CreateUnitOfWork().Utilities.GetBomUsages()
    End Function

    Public Function GetObjectTypesMapping() As Dictionary(Of Integer, MetaData.CustomValuePair)
        ' No unit of work is involved; the mapping comes entirely from ReflectionHelper.
        Return ReflectionHelper.GetObjectTypeMapping()
    End Function

    <HttpGet()>
    Public Function ValidateDescription(objecttype As Common.Enums.ObjectType, shortdescription As String, Optional description As String = "") As ValidatedObjectDTO
        ' The description parameter defaults to an empty string when omitted, so only objecttype
        ' and shortdescription must appear in the query.
        Return CreateUnitOfWork().Utilities.ValidateDescription(objecttype, shortdescription, description)
    End Function

    <Filters.ActionExceptionMessage("ExtractLogContext")>
    Public Function ExtractLogDirectory() As String
        ' Takes the first path LogManager reports; only its directory part is kept.
        Dim logPath As String = LogManager.GetLogFilePaths().FirstOrDefault()
        ' InStrRev is 1-based, so Substring keeps everything up to and including the last
        ' separator. For C:\logs\app.log on Windows, InStrRev returns 8 and the result is
        ' C:\logs\. With no separator it returns 0 and the result is empty.
        logPath = logPath.Substring(0, InStrRev(logPath, Path.DirectorySeparatorChar))
        Return logPath
    End Function

    <HttpGet()>
    <Web.Http.OverrideAuthentication>
    Public Function DownloadCurrentLog(relativeLog As String, startSelectedDate As Date, endSelectedDate As String) As HttpResponseMessage
        ' The delegate runs when the response body is written, after this action has returned, and
        ' the zip is built and saved into outputStream at that point.
        Dim pushStreamContent As PushStreamContent = New PushStreamContent(Sub(outputStream As Stream, content As HttpContent, Transportcontent As TransportContext)
                                                                               Try
                                                                                   Using zip = New ZipFile()
                                                                                       Dim logPath As String = ExtractLogDirectory()
                                                                                       Dim fullLogPath As String = logPath & relativeLog
                                                                                       ' The absolute form of the log directory gets a
                                                                                       ' trailing separator, so the prefix test below
                                                                                       ' cannot match a sibling folder such as C:\logs2
                                                                                       ' against C:\logs.
                                                                                       Dim baseLogPath As String = Path.GetFullPath(logPath)
                                                                                       If Not baseLogPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                                                                                           baseLogPath &= Path.DirectorySeparatorChar
                                                                                       End If

                                                                                       ' The relativeLog value is used as a file name
                                                                                       ' prefix followed by a wildcard, and only the log
                                                                                       ' directory itself is searched, not its subfolders.
                                                                                       For Each logFile In Directory.GetFiles(logPath, relativeLog & "*", SearchOption.TopDirectoryOnly)
                                                                                           ' Files whose resolved full path does not start with
                                                                                           ' the log directory are skipped.
                                                                                           If Not Path.GetFullPath(logFile).StartsWith(baseLogPath, StringComparison.OrdinalIgnoreCase) Then
                                                                                               Continue For
                                                                                           End If
                                                                                           ' Only the day part of the last write time is
                                                                                           ' compared, so a file written late on the end day
                                                                                           ' still falls within the range.
                                                                                           Dim date_file As Date = File.GetLastWriteTime(logFile).Date
                                                                                           Dim end_date As Date
                                                                                           end_date = Nothing
                                                                                           ' When endSelectedDate is Nothing or the literal
                                                                                           ' text Nothing, the range collapses to the start
                                                                                           ' day; otherwise the string is parsed with
                                                                                           ' Date.Parse.
                                                                                           If endSelectedDate = "Nothing" Or endSelectedDate Is Nothing Then
                                                                                               end_date = startSelectedDate
                                                                                           Else
                                                                                               end_date = Date.Parse(endSelectedDate)
                                                                                           End If
                                                                                           ' Both bounds are inclusive, so a file last written
                                                                                           ' on the start day or the end day is added.
                                                                                           If date_file >= startSelectedDate AndAlso date_file <= end_date Then
                                                                                               ' The empty directory argument places each log at
                                                                                               ' the root of the archive rather than under its
                                                                                               ' folder path on disk.
                                                                                               zip.AddFile(logFile, "")
                                                                                           End If
                                                                                       Next
                                                                                       zip.Save(outputStream)
                                                                                   End Using

                                                                               Catch ex As Exception
                                                                                   ' Any failure while building the zip is wrapped into
                                                                                   ' a 500 response that carries the exception message.
                                                                                   Throw New HttpResponseException(Me.Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
                                                                               Finally
                                                                                   ' Closing outputStream marks the end of the pushed
                                                                                   ' content; without this the response would not
                                                                                   ' complete.
                                                                                   outputStream.Close()
                                                                               End Try
                                                                           End Sub)
        ' These headers mark the body as a zip attachment. The file name uses the server's current
        ' date in yyyyMMMdd form: a four-digit year, an abbreviated month name and a two-digit
        ' day.
        pushStreamContent.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/zip")
        pushStreamContent.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("attachment")
        pushStreamContent.Headers.ContentDisposition.FileName = $"LogFile-{Date.Now.ToString("yyyyMMMdd")}.zip"
        Return New HttpResponseMessage(HttpStatusCode.OK) With {.Content = pushStreamContent}
    End Function

    <HttpPost()>
    Public Function ConvertToPDF(<FromBody> data As Common.Utilities.SpreadSheetPdfExportSettings) As HttpResponseMessage
        Dim file As MemoryStream = Common.Utilities.SpreadSheetUtils.ExportToPdf(data)
        Dim response As HttpResponseMessage = New HttpResponseMessage(HttpStatusCode.OK)
        ' StreamContent sends the MemoryStream from its current position, so ExportToPdf must
        ' return it positioned at the start of the data. The stream is disposed together with the
        ' response content.
        response.Content = New StreamContent(file)
        ' The PDF is labelled only as generic binary data, so the client must know the format from
        ' the call itself.
        response.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
        Return response
    End Function

    <HttpPost()>
    Public Function ValidateQuery(<FromBody> aQuery As String) As HttpResponseMessage
        Try
            ' A bodiless 200 is returned only if ValidateQuery does not throw. The catch rethrows
            ' the original exception unchanged, stack trace included.
            CreateUnitOfWork().SqlQueryMethods.ValidateQuery(aQuery)

            Return Request.CreateResponse(HttpStatusCode.OK)
        Catch ex As Exception
            Throw
        End Try
    End Function

    <HttpGet()>
    Public Function PEDJobDidRunToday() As Boolean
        ' Returns the Boolean from PEDJobCheck on the specification maintainer.
        Return CreateUnitOfWork().Interspec.SpecificationMaintainer.PEDJobCheck()
    End Function

    <Filters.ActionExceptionMessage("GetAllowAnyPreference")>
    Public Function GetAllowAnyPreference() As Boolean

        Try
            ' Errors here are logged, then turned into a 500 response whose body is the exception
            ' message.
            Return CreateUnitOfWork().Utilities.GetAllowAnyPref()
        Catch ex As Exception
            Log.Error($"Cannot retrieve the Allow Any Children Preference value!", ex)
            Throw New HttpResponseException(Me.Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try

    End Function

End Class
End Namespace
