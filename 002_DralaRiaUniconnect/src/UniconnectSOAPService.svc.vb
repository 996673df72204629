' Exposes the SOAP endpoint with two operations. Each operation first demands the
' UniconnectServiceCaller role, and a failed check becomes an HTTP 403 fault. An upload is
' converted with the shared time zone database and handed to the base class, which queues it and
' starts a worker. The operation returns True as soon as queuing succeeds, not when the file has
' been processed. The list of formats comes from the ParserTypes application setting and is not
' read from the parsers themselves.
Imports System.Configuration
Imports System.Net
Imports System.Security.Permissions
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports RnD.Common.TimeZone
Imports DralaRia.Uniconnect.Exceptions

''' <summary>
''' PerCall gives each request a new instance, so the base constructor looks up the queue and opens
''' a new Unilink client on every call.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class UniconnectSOAPService
    Inherits UniconnectServiceBase
    Implements IUniconnectSOAPService

    ''' <summary>
    ''' Application setting key whose value lists extension and parser pairs.
    ''' </summary>
    Private Const ParserTypes As String = "ParserTypes"

    Public Function ProcessUniconnectFile(aFileProcessParameters As FileProcessParameters) As Boolean Implements IUniconnectSOAPService.ProcessUniconnectFile
        Try

            ' A Nothing name lets any principal pass if it is in the UniconnectServiceCaller role.
            ' Demand throws SecurityException for any other principal.
            Dim callerPermission As New PrincipalPermission(Nothing, "UniconnectServiceCaller")
            callerPermission.Demand()

            Logger.Info("SOAP Uniconnect Service received an Upload call.")
            ' A UniconnectUploadException from queuing is not a SecurityException, so it falls to
            ' the general handler below and gives False.
            ProcessUploadedBytes(FileProcessParametersInternal.FromFileProcessParamters(aFileProcessParameters, TimeZoneDatabase.TzDb))
        Catch ex As System.Security.SecurityException
            Dim message As String = String.Format("The Unilink service has encountered a serious error. You may not have permission to call the service.")
            Logger.Error(message, ex)
            ' A failed permission check reaches the caller as an HTTP 403 fault.
            Throw New WebFaultException(Of String)(message, HttpStatusCode.Forbidden)
        Catch ex As Exception
            ' Every other failure, including a file that could not be queued, returns False.
            Logger.Error("The Uniconnect service has encountered a serious error. The file has NOT been scheduled for processing.", ex)
            Return False
        End Try
        Return True
    End Function

    Public Function GetFormatTypes() As List(Of UniconnectFileFormat) Implements IUniconnectSOAPService.GetFormatTypes
        Try
            Dim callerPermission As New PrincipalPermission(Nothing, "UniconnectServiceCaller")
            callerPermission.Demand()
        Catch ex As System.Security.SecurityException
            Dim message As String = String.Format("The Unilink service has encountered a serious error. You may not have permission to call the service.")
            Logger.Error(message, ex)
            Throw New WebFaultException(Of String)(message, HttpStatusCode.Forbidden)
        End Try
        ' Reached only after the demand passed, because the handler above always throws.
        Return GetFormatTypesFromAppSettings
    End Function

    ''' <summary>
    ''' Parses a setting such as "csv:CsvParser;txt:TxtParser" into two entries (csv with CsvParser,
    ''' txt with TxtParser). A missing or empty setting gives an empty list, and parts after a
    ''' second colon are ignored.
    ''' </summary>
    Private Function GetFormatTypesFromAppSettings() As List(Of UniconnectFileFormat)
        Dim ParserTypeStr As String = ConfigurationManager.AppSettings(ParserTypes)
        Dim formatTypes As New List(Of UniconnectFileFormat)
        Dim splitted As String()
        Dim fileFormatType As UniconnectFileFormat
        If Not String.IsNullOrEmpty(ParserTypeStr) Then
            For Each parserType In ParserTypeStr.Split(New Char() {";"c})
                fileFormatType = New UniconnectFileFormat
                ' Each entry needs a colon, because index 1 is read unconditionally.
                splitted = parserType.Split(New Char() {":"c})
                fileFormatType.ExtensionName = splitted.ElementAt(0)
                fileFormatType.ParserName = splitted.ElementAt(1)
                formatTypes.Add(fileFormatType)
            Next
        End If

        Return formatTypes
    End Function

End Class
