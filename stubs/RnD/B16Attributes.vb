' Stand-in for the LIMS business layer's attribute definitions: a versioned table of attributes listed for the grid.
Imports RnD.BusinessLayer.Interfaces.Model

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class AttributeDTO
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Attributes As AttributeService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Attributes As AttributeService Implements Interfaces.Factory.IBusinessObjectFactory.Attributes
            Get
                Return New AttributeService(Me)
            End Get
        End Property
    End Class

    Public Class AttributeService
        Inherits VersionedTable(Of AttributeDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        ' The search text, when given, keeps the attributes whose short or long description contains it.
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, Optional aSearch As String = Nothing, Optional aIncludeCount As Boolean = True) As ODataWrapper(Of AttributeDTO)
            Dim lPage = MyBase.GetHeaders(aFilters, aOrderBy, 0, 0)
            Dim lRows = lPage.Value.Where(Function(a) String.IsNullOrEmpty(aSearch) OrElse (a.ShortDescription & " " & a.Description).IndexOf(aSearch, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
            Return New ODataWrapper(Of AttributeDTO) With {.Count = If(aIncludeCount, lRows.Count, 0), .Value = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function
    End Class
End Namespace
