' Stand-in for the LIMS business layer's worksheets: a worksheet holds rows, one a sample method, with a value each; its info cards, attributes and grid.
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class WorksheetHeaderDTO
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property WorksheetType As Decimal?
        Public Property WorksheetTypeVersion As Decimal?
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property Completed As Boolean
        Public Property Comment As String
        Public Property RowCount As Integer
        Public Property TransactionId As Decimal?
    End Class

    Public Class WorksheetFullDTO : Inherits WorksheetHeaderDTO
        Public Property Attributes As New List(Of AttributeDTO)
        Public Property InfoCards As New List(Of InfoCardFullDTO)
        Public Property Rows As New List(Of WorksheetDetailsSavableDataDTO.RowDTO)
    End Class

    Public Class WorksheetGridRowDTO : Inherits WorksheetFullDTO
        Public Property ShouldSaveChanges As Boolean
        Public Property InfoFields As New List(Of InfoFieldFullDTO)
    End Class

    Partial Public Class InfoFieldFullDTO
        Public Property Worksheet As Decimal?
    End Class

    Public Class MethodKeys : Inherits BaseDTO
        Public Property Sample As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
        Public Property MethodId As Decimal?
        Public Property MethodNode As Decimal?
    End Class

    Public Class WorksheetDetailsSavableDataDTO : Inherits BaseDTO
        Public Property Rows As New List(Of RowDTO)
        Public Class RowDTO : Inherits MethodKeys
            Public Property SampleId As Decimal?
            Public Property RowSeqNumber As Decimal?
            Public Property Value As String
        End Class
    End Class

    Public Class WorksheetDetailsDataDTO : Inherits BaseDTO
        Public Property Total As Integer
        Public Property Rows As List(Of WorksheetDetailsSavableDataDTO.RowDTO)
    End Class

    Public Class WorksheetsWorksheetTypes : Inherits BaseDTO
        Public Property Worksheets As List(Of WorksheetHeaderDTO)
        Public Property WorksheetTypes As List(Of WorksheetTypeHeaderDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
    Public Class RnDSuiteGridHeaderDTO : Inherits BaseDTO
        Public Property Columns As New List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Worksheet As WorksheetService
        ReadOnly Property Worksheets As Worksheets
        ReadOnly Property WorksheetInfoCards As WorksheetInfo
        ReadOnly Property WorksheetInfoFields As WorksheetInfo
        ReadOnly Property WorksheetAttributes As WorksheetInfo
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        ' The worksheet as this unit of work changes it; stored on SaveChanges.
        Public Function EditWorksheet(aId As Decimal?) As WorksheetFullDTO
            Return Edited(CDec(If(aId, 0D)), Function() Worksheet.GetFull(aId))
        End Function

        Public ReadOnly Property Worksheet As WorksheetService Implements Interfaces.Factory.IBusinessObjectFactory.Worksheet
            Get
                Return New WorksheetService(Me)
            End Get
        End Property
        Public ReadOnly Property Worksheets As Worksheets Implements Interfaces.Factory.IBusinessObjectFactory.Worksheets
            Get
                Return New Worksheets(Me)
            End Get
        End Property
        Public ReadOnly Property WorksheetInfo As WorksheetInfo Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetInfoCards, Interfaces.Factory.IBusinessObjectFactory.WorksheetInfoFields, Interfaces.Factory.IBusinessObjectFactory.WorksheetAttributes
            Get
                Return New WorksheetInfo(Me)
            End Get
        End Property
    End Class

    Public Class WorksheetService
        Inherits Table(Of WorksheetFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetFull(aId As Decimal?) As WorksheetFullDTO
            Dim lWorksheet = Samples.Copy(Of WorksheetFullDTO)(Find(aId))
            If lWorksheet Is Nothing Then Throw New BusinessException($"Worksheet {aId} does not exist.")
            lWorksheet.RowCount = lWorksheet.Rows.Count
            Return lWorksheet
        End Function
        Public Function GetHeader(aId As Decimal?) As WorksheetHeaderDTO
            Return Samples.Copy(Of WorksheetHeaderDTO)(GetFull(aId))
        End Function
        Public Function GetInfoDetailsLazy(aId As Decimal?) As WorksheetFullDTO
            Dim lWorksheet = GetFull(aId)
            lWorksheet.InfoCards.ForEach(Sub(c) c.InfoFields = New List(Of InfoFieldFullDTO))
            Return lWorksheet
        End Function

        ' The details grid shows the row keys and the value of each row.
        Public Function GetWorksheetDetailsHeader(aId As Decimal?) As RnDSuiteGridHeaderDTO
            GetFull(aId)
            Return New RnDSuiteGridHeaderDTO With {.Columns = GetType(WorksheetDetailsSavableDataDTO.RowDTO).GetProperties().Where(Function(p) p.Name <> "TypeName").Select(Function(p) p.Name).ToList()}
        End Function
        Public Function GetWorksheetDetailsData(aId As Decimal?, aSkip As Integer, aTake As Integer) As WorksheetDetailsDataDTO
            Dim lRows = GetFull(aId).Rows
            Return New WorksheetDetailsDataDTO With {.Total = lRows.Count, .Rows = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function
        Public Sub UpdateWorksheetDetails(aId As Decimal?, aModel As WorksheetDetailsSavableDataDTO)
            Dim lWorksheet = Uow.EditWorksheet(aId)
            For Each lRow In aModel.Rows
                Dim lStored = lWorksheet.Rows.FirstOrDefault(Function(r) Equals(r.RowSeqNumber, lRow.RowSeqNumber))
                If lStored Is Nothing Then Throw New BusinessException($"Worksheet {aId} has no row {lRow.RowSeqNumber}.")
                lStored.Value = lRow.Value
            Next
        End Sub

        Public Function CreateWorksheet(aType As Decimal, aVersion As Decimal, Optional aTaskType As String = Nothing, Optional aTask As String = Nothing, Optional aFilters As List(Of TaskFilterDTO) = Nothing) As WorksheetFullDTO
            Dim lType = Uow.WorksheetType.GetFull(aType, aVersion)
            Dim lWorksheet = Save(Fill(New WorksheetFullDTO With {.WorksheetType = lType.Id, .WorksheetTypeVersion = lType.Version, .Description = lType.Description}, aFilters))
            If String.IsNullOrEmpty(lWorksheet.ShortDescription) Then lWorksheet.ShortDescription = $"{lType.ShortDescription}-{DataStore.KeyText(lWorksheet.Id)}"
            Return lWorksheet
        End Function
        Public Sub CompleteWorksheet(aId As Decimal?)
            Uow.EditWorksheet(aId).Completed = True
        End Sub

        ' Each method becomes a row of the worksheet, numbered on from the last row.
        Public Sub AssignMethods(aId As Decimal?, aMethods As List(Of MethodKeys))
            Dim lWorksheet = Uow.EditWorksheet(aId)
            For Each lMethod In aMethods
                Dim lRow = Samples.Copy(Of WorksheetDetailsSavableDataDTO.RowDTO)(lMethod)
                lRow.SampleId = lMethod.Sample
                lRow.RowSeqNumber = lWorksheet.Rows.Select(Function(r) CDec(If(r.RowSeqNumber, 0D))).DefaultIfEmpty(0D).Max() + 1D
                lWorksheet.Rows.Add(lRow)
            Next
        End Sub
        Public Sub RemoveMethod(aId As Decimal?, aMethod As MethodKeys)
            Uow.EditWorksheet(aId).Rows.RemoveAll(Function(r) Equals(r.SampleId, aMethod.Sample) AndAlso Equals(r.MethodId, aMethod.MethodId) AndAlso Equals(r.MethodNode, aMethod.MethodNode))
        End Sub
        Public Sub RemoveRow(aId As Decimal?, aSample As Decimal?, aRowSeqNumber As Decimal?)
            Uow.EditWorksheet(aId).Rows.RemoveAll(Function(r) Equals(r.SampleId, aSample) AndAlso Equals(r.RowSeqNumber, aRowSeqNumber))
        End Sub
        ' The open worksheets and the active worksheet types the methods can go to.
        Public Function GetWorksheetsForMethodAssignment(aMethods As List(Of MethodKeys)) As WorksheetsWorksheetTypes
            Return New WorksheetsWorksheetTypes With {.Worksheets = All().Where(Function(w) Not w.Completed).Select(Function(w) Samples.Copy(Of WorksheetHeaderDTO)(w)).ToList(),
                .WorksheetTypes = Uow.WorksheetTypes.GetActiveHeaders(Nothing, Nothing, 0, 0, Nothing, Nothing).Value}
        End Function

        Public Sub CheckRequiredComments(aWorksheet As WorksheetFullDTO, aId As Decimal?)
            Dim lStored = GetFull(aId)
            Uow.Comment.CheckRequired("Worksheet", aId, aWorksheet.Status, aWorksheet.Comment, lStored.Status, lStored.LifeCycle)
        End Sub
        Public Sub UpdateWorksheet(aWorksheet As WorksheetFullDTO, aOriginal As WorksheetFullDTO)
            Dim lWorksheet = Uow.EditWorksheet(aWorksheet.Id)
            lWorksheet.ShortDescription = aWorksheet.ShortDescription
            lWorksheet.Description = aWorksheet.Description
            lWorksheet.Status = aWorksheet.Status
            lWorksheet.Comment = aWorksheet.Comment
            lWorksheet.Attributes = aWorksheet.Attributes
        End Sub
    End Class

    Public Class Worksheets
        Inherits Table(Of WorksheetFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aExpression As String) As ODataWrapper(Of WorksheetFullDTO)
            Return GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, aExpression)
        End Function
    End Class

    Public Class WorksheetInfo
        Inherits Table(Of WorksheetFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetLazy(aWorksheet As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return Uow.Worksheet.GetInfoDetailsLazy(aWorksheet).InfoCards.AsQueryable()
        End Function
        Public Function GetLazy(aWorksheet As Decimal?, aInfoCard As Decimal?, aNodeNumber As Decimal?) As IQueryable(Of InfoFieldFullDTO)
            Return InfoCardList.CardFields(Uow.Worksheet.GetFull(aWorksheet).InfoCards, aInfoCard, aNodeNumber)
        End Function
        Public Sub UpdateInfoFields(aFields As List(Of InfoFieldFullDTO), aOriginal As List(Of InfoFieldFullDTO))
            InfoCardList.UpdateChanged(aFields, aOriginal, Function(f) Uow.EditWorksheet(f.Worksheet).InfoCards, Function(f) $"worksheet {f.Worksheet}")
        End Sub
        Public Sub UpdateAttributes(aWorksheet As WorksheetGridRowDTO, aOriginal As WorksheetGridRowDTO)
            If Samples.Changed(aWorksheet.Attributes, aOriginal.Attributes) Then Uow.EditWorksheet(aWorksheet.Id).Attributes = aWorksheet.Attributes
        End Sub
    End Class
End Namespace
