' Stand-in for the LIMS business layer's prices: prices of priceable items (materials, ...), price types, and the price choices of a formulation material.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class PriceHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property ObjectType As String
        Public Property ObjectId As Decimal?
        Public Property PriceType As Decimal?
        Public Property Value As Decimal?
        Public Property ValidFrom As Date?
    End Class

    Public Class PriceFullDTO : Inherits PriceHeaderDTO
    End Class

    Public Class PriceDropdownInfoDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Type As String
        Public Property Description As String
    End Class

    Public Class PriceTypeDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property Standard As Boolean
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Price As Prices
        ReadOnly Property Prices As Prices
        ReadOnly Property FWB As FwbServices
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Prices As Prices Implements Interfaces.Factory.IBusinessObjectFactory.Price, Interfaces.Factory.IBusinessObjectFactory.Prices
            Get
                Return New Prices(Me)
            End Get
        End Property
        Public ReadOnly Property FWB As FwbServices Implements Interfaces.Factory.IBusinessObjectFactory.FWB
            Get
                Return New FwbServices(Me)
            End Get
        End Property
    End Class

    ' The formula workbench services.
    Partial Public Class FwbServices
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public ReadOnly Property FormulationPrices As FormulationPrices
            Get
                Return New FormulationPrices(mUow)
            End Get
        End Property
    End Class

    Public Class Prices
        Inherits Table(Of PriceFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Shared Function Headers(aPage As ODataWrapper(Of PriceFullDTO)) As ODataWrapper(Of PriceHeaderDTO)
            Return New ODataWrapper(Of PriceHeaderDTO) With {.Count = aPage.Count, .Value = aPage.Value.Select(Function(p) Samples.Copy(Of PriceHeaderDTO)(p)).ToList()}
        End Function

        Public Function CreatePrice() As PriceFullDTO
            Return New PriceFullDTO With {.ValidFrom = Date.Today}
        End Function

        ' For a new version: the price as a new one (no id), valid from today.
        Public Function GetFull(aId As Decimal?, aForCreatingNewVersion As Boolean) As PriceFullDTO
            Dim lPrice = Samples.Copy(Of PriceFullDTO)(Find(aId))
            If lPrice Is Nothing Then Throw New BusinessException($"Price {aId} does not exist.")
            If aForCreatingNewVersion Then lPrice.Id = Nothing : lPrice.ValidFrom = Date.Today
            Return lPrice
        End Function

        Public Sub UpdatePrice(aPrice As PriceFullDTO, aOriginal As PriceFullDTO)
            Save(aPrice)
        End Sub

        Public Function GetHeadersForOpenWizard(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aExpression As String) As ODataWrapper(Of PriceHeaderDTO)
            Return Headers(GetHeaders(aFilters, aOrderBy, aSkip, aTake, Nothing, aExpression))
        End Function

        Public Function GetPriceDropdownInfo(aType As String, aFilterText As String, aSkip As Integer, aTake As Integer) As ODataWrapper(Of PriceDropdownInfoDTO)
            Dim lItems = Uow.Table(Of PriceDropdownInfoDTO)().All().Where(Function(i) i.Type = aType AndAlso If(i.Description, "").IndexOf(If(aFilterText, ""), StringComparison.OrdinalIgnoreCase) >= 0).ToList()
            Return New ODataWrapper(Of PriceDropdownInfoDTO) With {.Count = lItems.Count, .Value = lItems.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function

        Public Function GetPriceTypes(aStandardOnly As Boolean) As ODataWrapper(Of PriceTypeDTO)
            Dim lTypes = Uow.Table(Of PriceTypeDTO)().All().Where(Function(t) t.Standard OrElse Not aStandardOnly).ToList()
            Return New ODataWrapper(Of PriceTypeDTO) With {.Count = lTypes.Count, .Value = lTypes}
        End Function
    End Class

    Partial Public Class FormulationPrices
        Inherits Table(Of PriceFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        ' The prices of the object type that the OBJECT_TYPE column filter names, with the other filters applied.
        Public Function GetFormulationPricesPossibilities(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer) As ODataWrapper(Of PriceHeaderDTO)
            Dim lType = aFilters.First(Function(f) f.ColumnID = "OBJECT_TYPE").Value
            Return Prices.Headers(GetHeaders(aFilters, aOrderBy, aSkip, aTake, Nothing, Nothing, Function(p) p.ObjectType = lType))
        End Function
    End Class
End Namespace
