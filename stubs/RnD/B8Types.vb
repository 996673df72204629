' Stand-in for the LIMS business layer's worksheet types, plate types (with their well layout) and well types.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces
Imports System.Web.Http.OData.Query

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class WorksheetTypeHeaderDTO
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Public Class WorksheetTypeFullDTO : Inherits WorksheetTypeHeaderDTO
        Public Property Attributes As New List(Of AttributeDTO)
    End Class

    Public Class PlateTypeHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
        Public Property NumberOfRows As Integer
        Public Property NumberOfColumns As Integer
    End Class

    Public Class PlateTypeFullDTO : Inherits PlateTypeHeaderDTO
        Public Property Attributes As New List(Of AttributeDTO)
        Public Property Wells As New List(Of WellDTO)
    End Class

    ' One well of a plate type's or a plate's layout: its well type and, on a plate, its sample.
    Public Class WellDTO : Inherits BaseDTO
        Public Property RowNumber As Integer
        Public Property ColumnNumber As Integer
        Public Property WellType As Decimal?
        Public Property Sample As Decimal?
    End Class

    Public Class PlateTypeDetailsDataDTO : Inherits BaseDTO
        Public Property Rows As New List(Of WellDTO)
    End Class

    Public Class WellTypeDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property Color As String
        Public Property IsSampleWell As Boolean
        Public Property Active As Boolean
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
    Public Class RnDSuiteMatrixHeaderDTO : Inherits BaseDTO
        Public Property Rows As New List(Of String)
        Public Property Columns As New List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property WorksheetType As WorksheetTypeService
        ReadOnly Property WorksheetTypes As WorksheetTypes
        ReadOnly Property PlateType As PlateTypeService
        ReadOnly Property PlateTypes As PlateTypes
        ReadOnly Property WellType As WellTypes
        ReadOnly Property WellTypes As WellTypes
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property WorksheetType As WorksheetTypeService Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetType
            Get
                Return New WorksheetTypeService(Me)
            End Get
        End Property
        Public ReadOnly Property WorksheetTypes As WorksheetTypes Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetTypes
            Get
                Return New WorksheetTypes(Me)
            End Get
        End Property
        Public ReadOnly Property PlateType As PlateTypeService Implements Interfaces.Factory.IBusinessObjectFactory.PlateType
            Get
                Return New PlateTypeService(Me)
            End Get
        End Property
        Public ReadOnly Property PlateTypes As PlateTypes Implements Interfaces.Factory.IBusinessObjectFactory.PlateTypes
            Get
                Return New PlateTypes(Me)
            End Get
        End Property
        Public ReadOnly Property WellTypes As WellTypes Implements Interfaces.Factory.IBusinessObjectFactory.WellType, Interfaces.Factory.IBusinessObjectFactory.WellTypes
            Get
                Return New WellTypes(Me)
            End Get
        End Property
    End Class

    Partial Public Class Table(Of T As Class)
        ' A page of rows given as another (header) type.
        Public Shared Function AsHeaders(Of THeader)(aPage As ODataWrapper(Of T)) As ODataWrapper(Of THeader)
            Return New ODataWrapper(Of THeader) With {.Count = aPage.Count, .Value = aPage.Value.Select(Function(r) Samples.Copy(Of THeader)(r)).ToList()}
        End Function
    End Class

    Public Class WorksheetTypeService
        Inherits VersionedTable(Of WorksheetTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreateWorksheetType() As WorksheetTypeFullDTO
            Return New WorksheetTypeFullDTO With {.Version = 1D, .Active = True}
        End Function
        Public Sub UpdateWorksheetType(aType As WorksheetTypeFullDTO, aOriginal As WorksheetTypeFullDTO)
            Save(aType)
        End Sub
    End Class

    Public Class WorksheetTypes
        Inherits Table(Of WorksheetTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetActiveHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aExpression As String) As ODataWrapper(Of WorksheetTypeHeaderDTO)
            Return AsHeaders(Of WorksheetTypeHeaderDTO)(GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, aExpression, Function(t) t.Active))
        End Function
        Public Function GetHeadersWithAttributes() As IQueryable(Of WorksheetTypeFullDTO)
            Return All().AsQueryable()
        End Function
    End Class

    Public Class PlateTypeService
        Inherits VersionedTable(Of PlateTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreatePlateType() As PlateTypeFullDTO
            Return New PlateTypeFullDTO With {.Version = 1D, .Active = True}
        End Function
        Public Sub UpdatePlateType(aType As PlateTypeFullDTO, aOriginal As PlateTypeFullDTO)
            Save(aType)
        End Sub
        ' Row letters and column numbers of the plate type's grid.
        Public Function GetPlateTypeDetailsHeaders(aId As Decimal, aVersion As Decimal) As RnDSuiteMatrixHeaderDTO
            Dim lType = GetFull(aId, aVersion)
            Return New RnDSuiteMatrixHeaderDTO With {.Rows = Enumerable.Range(0, lType.NumberOfRows).Select(Function(r) ChrW(AscW("A"c) + r).ToString()).ToList(),
                .Columns = Enumerable.Range(1, lType.NumberOfColumns).Select(Function(c) c.ToString()).ToList()}
        End Function
        Public Function GetPlateTypeDetailsData(aId As Decimal, aVersion As Decimal) As PlateTypeDetailsDataDTO
            Return New PlateTypeDetailsDataDTO With {.Rows = GetFull(aId, aVersion).Wells}
        End Function
        ' Sets the well types of the given wells.
        Public Sub UpdateDetails(aId As Decimal, aVersion As Decimal, aModel As PlateTypeDetailsDataDTO)
            Dim lType = GetFull(aId, aVersion)
            For Each lWell In aModel.Rows
                lType.Wells.RemoveAll(Function(w) w.RowNumber = lWell.RowNumber AndAlso w.ColumnNumber = lWell.ColumnNumber)
                lType.Wells.Add(lWell)
            Next
            lType.Wells = lType.Wells.OrderBy(Function(w) w.RowNumber).ThenBy(Function(w) w.ColumnNumber).ToList()
            Save(lType)
        End Sub
    End Class

    Public Class PlateTypes
        Inherits Table(Of PlateTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetActiveHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal()) As ODataWrapper(Of PlateTypeHeaderDTO)
            Return AsHeaders(Of PlateTypeHeaderDTO)(GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, Nothing, Function(t) t.Active))
        End Function
        Public Function GetHeadersWithAttributes() As IQueryable(Of PlateTypeFullDTO)
            Return All().AsQueryable()
        End Function
    End Class

    Public Class WellTypes
        Inherits Table(Of WellTypeDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        ' The active well types only.
        Public Function GetFilteredHeaders(aOqo As ODataQueryOptions(Of WellTypeDTO)) As IQueryable(Of WellTypeDTO)
            Return CType(aOqo.ApplyTo(All().Where(Function(w) w.Active).AsQueryable()), IQueryable(Of WellTypeDTO))
        End Function
        Public Function GetFull(aId As Decimal) As WellTypeDTO
            Dim lType = Find(aId)
            If lType Is Nothing Then Throw New BusinessException($"Well type {aId} does not exist.")
            Return lType
        End Function
        Public Function CreateWellType() As WellTypeDTO
            Return New WellTypeDTO With {.Active = True}
        End Function
        Public Function GetSampleWellType() As List(Of Decimal)
            Return All().Where(Function(w) w.IsSampleWell).Select(Function(w) CDec(w.Id)).ToList()
        End Function
        Public Sub UpdateWellType(aType As WellTypeDTO, aOriginal As WellTypeDTO)
            Save(aType)
        End Sub
        Public Sub RemoveWellType(aId As Decimal)
            Delete(GetFull(aId))
        End Sub
    End Class
End Namespace
