' Fetches the SOP document attached to a sample type, a method definition or a piece of equipment,
' each identified by ID and version. All three actions follow the same steps: load the owner, fail
' if it is missing, load the linked document by its own ID and version, and optionally drop the
' binary Data. Any exception inside, including the not-found case, becomes a 500 response whose
' body is the exception message. An owner without an SOP yields Nothing.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
Public Class SOPDocumentController
    Inherits BaseController

    <ActionExceptionMessage("GetSampleSOP")>
    Public Function GetSampleSOP(ByVal aSampleTypeId As Decimal, ByVal aSampleTypeVersion As Decimal, ByVal aIncludeBinaryData As Boolean) As DocumentDTO
        Try
            Using lUnitOfWork = CreateUnitOfWork()
                Dim lSampleType As SampleTypeFullDTO = lUnitOfWork.SampleType.GetFull(aSampleTypeId, aSampleTypeVersion)

                ' Thrown so the Catch below reports it; for ID 5 and version 2 the client gets
                ' status 500 with "Sample Type with ID 5 and VERSION 2 was not found!".
                If lSampleType Is Nothing Then
                    Throw New System.Exception(String.Format("Sample Type with ID {0} and VERSION {1} was not found!", aSampleTypeId, aSampleTypeVersion))
                End If

                If lSampleType.SOPDocument IsNot Nothing Then
                    ' The document is looked up by the SOP reference's own ID and version, not by
                    ' the sample type's.
                    Dim lDocument As DocumentDTO = lUnitOfWork.Document.GetFull(lSampleType.SOPDocument.ID.Value, lSampleType.SOPDocument.Version.Value)

                    ' With aIncludeBinaryData False the metadata is still returned, but Data is
                    ' set to Nothing before the response.
                    If Not aIncludeBinaryData Then
                        lDocument.Data = Nothing
                    End If
                    Return lDocument
                End If
            End Using
        Catch lEx As Exception
            Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.InternalServerError, lEx.Message))
        End Try

        ' Reached only when the owner exists but has no SOPDocument, since every other path
        ' returns or throws.
        Return Nothing
    End Function

    <ActionExceptionMessage("GetMethodSOP")>
    Public Function GetMethodSOP(ByVal aMethodId As Decimal, ByVal aMethodVersion As Decimal, ByVal aIncludeBinaryData As Boolean) As DocumentDTO
        Try
            Using lUnitOfWork = CreateUnitOfWork()
                Dim lMethodDefinition As MethodDefinitionFullDTO = lUnitOfWork.MethodDefinition.GetFull(aMethodId, aMethodVersion)

                If lMethodDefinition Is Nothing Then
                    Throw New System.Exception(String.Format("Method with ID {0} and VERSION {1} was not found!", aMethodId, aMethodVersion))
                End If

                If lMethodDefinition.SOPDocument IsNot Nothing Then
                    ' Same lookup as for sample types, using the method definition's SOP
                    ' reference.
                    Dim lDocument As DocumentDTO = lUnitOfWork.Document.GetFull(lMethodDefinition.SOPDocument.ID.Value, lMethodDefinition.SOPDocument.Version.Value)

                    If Not aIncludeBinaryData Then
                        lDocument.Data = Nothing
                    End If
                    Return lDocument
                End If
            End Using
        Catch lEx As Exception
            Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.InternalServerError, lEx.Message))
        End Try

        Return Nothing
    End Function

    <ActionExceptionMessage("GetEquipmentSOP")>
    Public Function GetEquipmentSOP(ByVal aEquipmentId As Decimal, ByVal aEquipmentVersion As Decimal, ByVal aIncludeBinaryData As Boolean) As DocumentDTO
        Try
            Using lUnitOfWork = CreateUnitOfWork()
                Dim lEquipment As EquipmentFullDTO = lUnitOfWork.Equipment.GetFull(aEquipmentId, aEquipmentVersion)

                If lEquipment Is Nothing Then
                    Throw New System.Exception(String.Format("Equipment with ID {0} and VERSION {1} was not found!", aEquipmentId, aEquipmentVersion))
                End If

                If lEquipment.SOPDocument IsNot Nothing Then
                    ' Same lookup for equipment; a missing equipment item also ends as a 500 with
                    ' its message.
                    Dim lDocument As DocumentDTO = lUnitOfWork.Document.GetFull(lEquipment.SOPDocument.ID.Value, lEquipment.SOPDocument.Version.Value)

                    If Not aIncludeBinaryData Then
                        lDocument.Data = Nothing
                    End If
                    Return lDocument
                End If
            End Using
        Catch lEx As Exception
            Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.InternalServerError, lEx.Message))
        End Try

        Return Nothing
    End Function

End Class
End Namespace
