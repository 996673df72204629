' WCF contract for uploading a file as a raw stream, naming its parser, connection and time zone,
' and for listing supported formats.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.IO

<ServiceContract()>
Public Interface IUniconnectService
    <OperationContract()>
    Function ProcessUniconnectFile(aDataFile As Stream, aParserName As String, aConnectionName As String,
                                   aTimeZoneId As String) As Boolean
    <OperationContract()>
    Function GetFormatTypes() As List(Of UniconnectFileFormat)

End Interface
