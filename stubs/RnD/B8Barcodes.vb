' Stand-in for the LIMS business layer's barcode scanner: a barcode is the preamble (system setting BarcodePreamble), a letter (S sample, R request, W worksheet, P plate) and the object's id.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces
Imports RnD.Common.Model
Imports RnD.Common.Model.BarcodeScanner

Namespace RnD.Common.Model.BarcodeScanner
    Public Interface IBarcodeScanResponse
        Property Message As String
        Property MessageType As String
    End Interface

    Public Interface IBarcodeScanInDetailsReponse
        Inherits IBarcodeScanResponse
        Property Refresh As Boolean
    End Interface

    Public Class BarcodeScanResponse : Implements IBarcodeScanInDetailsReponse
        Public Property ObjectType As String
        Public Property ObjectId As Decimal?
        Public Property Message As String Implements IBarcodeScanResponse.Message
        Public Property MessageType As String Implements IBarcodeScanResponse.MessageType
        Public Property Refresh As Boolean Implements IBarcodeScanInDetailsReponse.Refresh
    End Class
End Namespace

Namespace RnD.Model.BarcodeScanner
    Public Class BarcodeScanWorksheetSelectionReponse : Inherits BarcodeScanResponse
        Public Property Selection As WorksheetDetailsRowDTO
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class WorksheetDetailsRowDTO : Inherits BaseDTO
        Public Property WorkSheetID As Decimal?
        Public Property SampleID As Decimal?
        Public Property RowNumber As Decimal?
    End Class

    Public Class BarcodeScanInDetailsTabResponseDTO : Inherits BaseDTO
        Public Property TransactionId As Decimal?
        Public Property Message As String
        Public Property MessageType As String
        Public Property Refresh As Boolean
    End Class

    Public Class BarcodeScanWorksheetSelectionReponseDTO : Inherits BarcodeScanInDetailsTabResponseDTO
        Public Property Selection As WorksheetDetailsRowDTO
    End Class

    Public Class BarcodeScanWorklistResponseDTO : Inherits BaseDTO
        Public Property Message As String
        Public Property MessageType As String
        Public Property ScannedElements As List(Of Decimal)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property BarcodeScanner As BarcodeScannerService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property BarcodeScanner As BarcodeScannerService Implements Interfaces.Factory.IBusinessObjectFactory.BarcodeScanner
            Get
                Return New BarcodeScannerService(Me)
            End Get
        End Property
    End Class

    Public Class BarcodeScannerService
        Private ReadOnly Uow As ObjectFactory
        Private Shared ReadOnly Kinds As New Dictionary(Of String, String) From {{"S", "Sample"}, {"R", "Request"}, {"W", "Worksheet"}, {"P", "Plate"}}
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub

        Public Function GetPreamble() As String
            Return If(Uow.Table(Of SystemSetting)().Find("BarcodePreamble")?.Value, "")
        End Function

        Private Function Exists(aKind As String, aId As Decimal) As Boolean
            Select Case aKind
                Case "Sample" : Return Uow.Table(Of SampleFullDTO)().Find(aId) IsNot Nothing
                Case "Request" : Return Uow.Table(Of RequestFullDTO)().Find(aId) IsNot Nothing
                Case "Worksheet" : Return Uow.Table(Of WorksheetFullDTO)().Find(aId) IsNot Nothing
                Case Else : Return Uow.Table(Of PlateFullDTO)().Find(aId) IsNot Nothing
            End Select
        End Function

        ' The object a barcode names, if it exists: Message says what was found.
        Public Function ExecuteScan(aValue As String) As IBarcodeScanResponse
            Dim lPreamble = GetPreamble()
            Dim lCode = If(aValue, "")
            If lCode.StartsWith(lPreamble) Then lCode = lCode.Substring(lPreamble.Length)
            Dim lId As Decimal
            If lCode.Length > 1 AndAlso Kinds.ContainsKey(lCode.Substring(0, 1).ToUpperInvariant()) AndAlso Decimal.TryParse(lCode.Substring(1), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, lId) Then
                Dim lKind = Kinds(lCode.Substring(0, 1).ToUpperInvariant())
                If Exists(lKind, lId) Then Return New BarcodeScanResponse With {.ObjectType = lKind, .ObjectId = lId, .Message = $"{lKind} {DataStore.KeyText(lId)}", .MessageType = "Success"}
            End If
            Return New BarcodeScanResponse With {.Message = $"No object has the barcode {aValue}.", .MessageType = "Error"}
        End Function

        ' The worklist shows the methods of a scanned sample.
        Public Function ExecuteWorklistScan(aValue As String) As BarcodeScanWorklistResponseDTO
            Dim lScan = DirectCast(ExecuteScan(aValue), BarcodeScanResponse)
            If lScan.ObjectType <> "Sample" Then Return New BarcodeScanWorklistResponseDTO With {.Message = If(lScan.ObjectId Is Nothing, lScan.Message, $"{lScan.Message} is not a sample."), .MessageType = "Error", .ScannedElements = New List(Of Decimal)}
            Return New BarcodeScanWorklistResponseDTO With {.Message = lScan.Message, .MessageType = lScan.MessageType,
                .ScannedElements = Uow.Table(Of MethodFullDTO)().All().Where(Function(m) Equals(m.Sample, lScan.ObjectId)).Select(Function(m) CDec(m.Id)).ToList()}
        End Function

        ' A scanned sample selects its row of the worksheet; any other scan is entered as the value of the selected row.
        Public Function ExecuteWorksheetDetailsScan(aWorksheet As Decimal, aValue As String, aSelectedRow As Decimal?, aSelectedCell As WorksheetDetailsSavableDataDTO) As IBarcodeScanInDetailsReponse
            Dim lScan = DirectCast(ExecuteScan(aValue), BarcodeScanResponse)
            Dim lWorksheet = Uow.Worksheet.GetFull(aWorksheet)
            If lScan.ObjectType = "Sample" Then
                Dim lRow = lWorksheet.Rows.FirstOrDefault(Function(r) Equals(r.SampleId, lScan.ObjectId))
                If lRow Is Nothing Then Return New BarcodeScanResponse With {.Message = $"{lScan.Message} is not on worksheet {aWorksheet}.", .MessageType = "Error"}
                Return New RnD.Model.BarcodeScanner.BarcodeScanWorksheetSelectionReponse With {.Message = lScan.Message, .MessageType = lScan.MessageType, .Selection = New WorksheetDetailsRowDTO With {.WorkSheetID = aWorksheet, .SampleID = lRow.SampleId, .RowNumber = lRow.RowSeqNumber}}
            End If
            If aSelectedRow Is Nothing Then Return New BarcodeScanResponse With {.Message = "Select a row first.", .MessageType = "Error"}
            Uow.Worksheet.UpdateWorksheetDetails(aWorksheet, New WorksheetDetailsSavableDataDTO With {.Rows = {New WorksheetDetailsSavableDataDTO.RowDTO With {.RowSeqNumber = aSelectedRow, .Value = aValue}}.ToList()})
            Return New BarcodeScanResponse With {.Message = $"Row {DataStore.KeyText(aSelectedRow)}: {aValue}", .MessageType = "Success", .Refresh = True}
        End Function

        ' A scanned sample goes into the selected well of the plate.
        Public Function ExecutePlateDetailsScan(aPlate As Decimal, aValue As String, aRow As Decimal, aColumn As Decimal) As IBarcodeScanInDetailsReponse
            Dim lScan = DirectCast(ExecuteScan(aValue), BarcodeScanResponse)
            If lScan.ObjectType <> "Sample" Then Return New BarcodeScanResponse With {.Message = If(lScan.ObjectId Is Nothing, lScan.Message, $"{lScan.Message} is not a sample."), .MessageType = "Error"}
            Dim lWell = Uow.EditPlate(aPlate).Wells.FirstOrDefault(Function(w) w.RowNumber = aRow AndAlso w.ColumnNumber = aColumn)
            If lWell Is Nothing OrElse lWell.Sample IsNot Nothing Then Throw New BusinessException($"Well {aRow}/{aColumn} of plate {aPlate} is not free.")
            lWell.Sample = lScan.ObjectId
            Return New BarcodeScanResponse With {.Message = $"{lScan.Message} in well {aRow}/{aColumn}", .MessageType = "Success", .Refresh = True}
        End Function
    End Class
End Namespace
