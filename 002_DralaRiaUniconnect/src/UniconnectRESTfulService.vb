' Exposes the upload and format-list operations over HTTP, and each one first demands that the
' caller hold the UniconnectServiceCaller role. An upload is parsed from a multipart body into
' processing parameters and handed to the base class's ProcessUploadedBytes. The format list comes
' from an application setting. A missing role becomes an HTTP 403 fault, while any other upload
' error is logged and answered with False.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.IO
Imports System.Configuration
Imports System.Security
Imports DralaRia.Uniconnect.Common
Imports System.Security.Permissions
Imports RnD.Common.TimeZone
Imports RnD.Common.Attributes
Imports HttpUtils

''' <summary>
''' PerCall gives each request its own service instance, so no instance state is shared between
''' calls.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class UniconnectRESTfulService
    Inherits UniconnectServiceBase
    Implements IUniconnectService

    ''' <summary>
    ''' Key of the application setting that holds the extension-to-parser list.
    ''' </summary>
    Const ParserTypes As String = "ParserTypes"

    <CustomLogging()>
    <WebInvoke(UriTemplate:="/ProcessUniconnectFile?ParserName={aParserName}&ConnectionName={aConnectionName}&TimeZoneId={aTimeZoneId}",
               BodyStyle:=WebMessageBodyStyle.WrappedRequest, Method:="POST",
               ResponseFormat:=WebMessageFormat.Json)>
    Function ProcessUniconnectFile(aDataFile As Stream, aParserName As String, aConnectionName As String,
                                   aTimeZoneId As String) As Boolean Implements IUniconnectService.ProcessUniconnectFile

        Try
            ' A Nothing name matches any user, so only membership in the role is checked; failing
            ' it throws SecurityException.
            Dim lCallerPermission As New PrincipalPermission(Nothing, "UniconnectServiceCaller")
            lCallerPermission.Demand()

            Logger.Info("RESTFul Uniconnect Service received an Upload call.")

            ' The request stream is parsed here, and the uploaded file's bytes and name become the
            ' Data and FileName below.
            Dim lFileParser As New HttpMultipartParser(aDataFile, "files")
            Dim lFileProcessParameters As New FileProcessParametersInternal() With {
                          .ConnectionName = aConnectionName,
                          .Data = lFileParser.FileContents,
                          .FileName = lFileParser.Filename,
                          .ParserName = aParserName,
                          .SourceFolderPath = String.Empty,
                          .TimeZoneId = New TimeZoneId(aTimeZoneId, TimeZoneDatabase.Windows)}
            ' Reached only after the role check and parsing succeed; a throw from processing falls
            ' to the general handler and yields False.
            ProcessUploadedBytes(lFileProcessParameters)
        Catch ex As SecurityException
            Dim lMessage As String

            lMessage = String.Format("The Uniconnect service has encountered a serious error. You may not have permission to call the service.")
            Logger.Error(lMessage, ex)
            ' Raised from inside a Catch, this fault skips the general handler below and reaches
            ' the caller as HTTP 403.
            Throw New WebFaultException(Of String)(lMessage, Net.HttpStatusCode.Forbidden)
        Catch ex As Exception
            ' Any other failure, such as a body that cannot be parsed or a file that could not be
            ' queued, returns False.
            Logger.Error("The Uniconnect service has encountered a serious error. The file has NOT been scheduled for processing.", ex)
            Return False
        End Try
        ' True is returned only when every step above ran without throwing.
        Return True
    End Function

    <CustomLogging()>
    <WebInvoke(Method:="GET",
               ResponseFormat:=WebMessageFormat.Json)>
    Public Function GetFormatTypes() As List(Of UniconnectFileFormat) Implements IUniconnectService.GetFormatTypes

        Try
            Dim lCallerPermission As New PrincipalPermission(Nothing, "UniconnectServiceCaller")
            lCallerPermission.Demand()
        Catch ex As SecurityException
            Dim lMessage As String

            lMessage = String.Format("he Unilink service has encountered a serious error. You may not have permission to call the service.")

            Logger.Error(lMessage, ex)
            Throw New WebFaultException(Of String)(lMessage, Net.HttpStatusCode.Forbidden)
        End Try

        ' The setting is read on every call; nothing is cached.
        Return GetFormatTypesFromAppSettings()
    End Function

    <CustomLogging()>
    Private Function GetFormatTypesFromAppSettings() As List(Of UniconnectFileFormat)

        Dim lParserTypesSetting As String = ConfigurationManager.AppSettings(ParserTypes)
        Dim lParserTypes As New List(Of UniconnectFileFormat)
        If Not String.IsNullOrEmpty(lParserTypesSetting) Then
            ' For example, the value csv:CsvParser;txt:TextParser yields two formats: csv handled
            ' by CsvParser and txt by TextParser.
            For Each lParserType As String In lParserTypesSetting.Split(";"c)
                Dim lFileFormat As New UniconnectFileFormat()
                ' Each entry is split on the colon: the part before it is the extension and the
                ' part after it is the parser name, so every entry needs one colon.
                Dim lParts As String() = lParserType.Split(":"c)
                lFileFormat.ExtensionName = lParts(0)
                lFileFormat.ParserName = lParts(1)
                lParserTypes.Add(lFileFormat)
            Next
        End If
        Return lParserTypes
    End Function
End Class
