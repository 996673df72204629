' WCF contract for submitting a file for processing and for listing the supported file formats.
Imports System.ServiceModel

<ServiceContract()>
Public Interface IUniconnectSOAPService

    <OperationContract()>
    Function ProcessUniconnectFile(ByVal aFileProcessParameters As FileProcessParameters) As Boolean

    <OperationContract()>
    Function GetFormatTypes() As List(Of UniconnectFileFormat)
End Interface
