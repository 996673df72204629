' Runs barcode scans sent by the client through the BarcodeScanner service on a fresh unit of work
' and returns the service's answer. Each scan action calls the service and then SaveChanges with a
' fixed message, both inside the Using block, so the changes are saved before the unit of work is
' disposed. The two details-tab actions also read the session's TransactionId before saving and
' copy it, with the message, message type and refresh flag, into a response DTO returned with
' status 200. GetPreamble only reads and saves nothing.
Imports DralaRiaSuiteBackend
Imports System
Imports System.Web.Http
Imports RnD.Common.Enums
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query
Imports System.Net
Imports System.Net.Http
Imports RnD.Common
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers

    Public Class BarcodeScannerController
        Inherits BaseController

        <ActionExceptionMessage("GetPreamble")>
        Public Function GetPreamble() As String
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.BarcodeScanner.GetPreamble()
            End Using
        End Function

        <ActionExceptionMessage("ExecuteScan")>
        Public Function ExecuteScan(<FromUri()> ByVal aScannedValue As String) As RnD.Common.Model.BarcodeScanner.IBarcodeScanResponse
            ' res is declared outside the Using so the scan result outlives disposal and can be
            ' returned after the unit of work is closed.
            Dim res As RnD.Common.Model.BarcodeScanner.IBarcodeScanResponse
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                res = uow.BarcodeScanner.ExecuteScan(aScannedValue)
                ' Saving comes after the scan and before disposal; if ExecuteScan throws,
                ' SaveChanges is never reached and the filter answers with a 500.
                uow.SaveChanges("Barcode scanned!", True)
            End Using

            Return res
        End Function

        <ActionExceptionMessage("ExecuteWorklistScan")>
        Public Function ExecuteWorklistScan(<FromUri()> ByVal aScannedValue As String) As BarcodeScanWorklistResponseDTO
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Dim res = uow.BarcodeScanner.ExecuteWorklistScan(aScannedValue)
                uow.SaveChanges("Barcode scanned!", True)
                ' Returning inside Using still disposes the unit of work, after SaveChanges has
                ' run and res has been taken.
                Return res
            End Using
        End Function

        ''' <summary>
        ''' The worksheet id is bound from the URI and the selected cell from the request body; the
        ''' selected row is nullable, so a scan may be sent with no row chosen.
        ''' </summary>
        <ActionExceptionMessage("ExecuteWorksheetDetails")>
        Public Function ExecuteWorksheetDetailsScan(<FromUri()> ByVal aWorksheetId As Decimal,
                                                    ByVal aScannedValue As String, ByVal aSelectedRow As Nullable(Of Decimal),
                                                    <FromBody()> aSelectedCell As WorksheetDetailsSavableDataDTO) As HttpResponseMessage

            Dim res As RnD.Common.Model.BarcodeScanner.IBarcodeScanInDetailsReponse
            Dim transactionId As Int64
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                res = uow.BarcodeScanner.ExecuteWorksheetDetailsScan(aWorksheetId, aScannedValue, aSelectedRow, aSelectedCell)
                ' The transaction id is read before SaveChanges, while the session is still open,
                ' and is copied into the response in both branches below.
                transactionId = uow.FactorySession.TransactionId

                uow.SaveChanges("Barcode scanned in Worksheet Details!", True)
            End Using

            Dim result As BarcodeScanInDetailsTabResponseDTO
            ' The check is made against the concrete selection response type, not the interface;
            ' only that type carries a Selection, which is copied into a WorksheetDetailsRowDTO
            ' with worksheet, sample and row number, and any other type takes the Else branch.
            If TypeOf (res) Is RnD.Model.BarcodeScanner.BarcodeScanWorksheetSelectionReponse Then

                ' The assignment narrows from the interface to the concrete type and is reached
                ' only after the TypeOf check, so it cannot fail on type.
                Dim resWS As RnD.Model.BarcodeScanner.BarcodeScanWorksheetSelectionReponse = res

                result = New BarcodeScanWorksheetSelectionReponseDTO() With
                    {
                        .TransactionId = transactionId,
                        .Message = res.Message,
                        .MessageType = res.MessageType,
                        .Refresh = res.Refresh,
                        .Selection = New WorksheetDetailsRowDTO() With {.WorkSheetID = resWS.Selection.WorkSheetID,
                                                                        .SampleID = resWS.Selection.SampleID,
                                                                        .RowNumber = resWS.Selection.RowNumber}
                                                                            }
            Else
                ' The base DTO carries only the transaction id and the message fields, with no
                ' selection.
                result = New BarcodeScanInDetailsTabResponseDTO() With
                    {
                        .TransactionId = transactionId,
                        .Message = res.Message,
                        .MessageType = res.MessageType,
                        .Refresh = res.Refresh
                    }
            End If
            Return Request.CreateResponse(HttpStatusCode.OK, result)


        End Function

        <ActionExceptionMessage("ExecutePlateDetails")>
        Public Function ExecutePlateDetailsScan(<FromUri()> ByVal aPlateId As Decimal, ByVal aScannedValue As String,
                                                ByVal aSelectedRow As Decimal, ByVal aSelectedColumn As Decimal) As HttpResponseMessage
            Dim res As RnD.Common.Model.BarcodeScanner.IBarcodeScanInDetailsReponse
            Dim transactionId As Int64
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Plate scans locate the cell by row and column, and both are required here,
                ' unlike the nullable worksheet row.
                res = uow.BarcodeScanner.ExecutePlateDetailsScan(aPlateId, aScannedValue, aSelectedRow, aSelectedColumn)
                transactionId = uow.FactorySession.TransactionId

                uow.SaveChanges("Barcode scanned in Plate Details!", True)
            End Using

            ' Plate scans always answer with the base DTO, so no selection is built whatever
            ' response type the service returns.
            Dim result = New BarcodeScanInDetailsTabResponseDTO() With
                    {
                        .TransactionId = transactionId,
                        .Message = res.Message,
                        .MessageType = res.MessageType,
                        .Refresh = res.Refresh
                    }

            Return Request.CreateResponse(HttpStatusCode.OK, result)

        End Function
    End Class

End Namespace
