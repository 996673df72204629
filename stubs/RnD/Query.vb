' Stand-in for the LIMS business layer's task filters and paged header lists: filters, ordering and paging applied to the in-memory tables.
Imports System.Reflection
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces
Imports RnD.BusinessLayer.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class TaskFilterDTO : Inherits BaseDTO
        Public Property Logic As String
        Public Property Field As String
        Public Property [Operator] As String
        Public Property Value As String
    End Class

    Public Class ODataWrapper(Of T)
        Public Property Count As Integer
        Public Property Value As List(Of T)
    End Class

    Public Class StudyFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class Table(Of T As Class)
        Private Shared Function Matches(aItem As T, aFilter As TaskFilterDTO) As Boolean
            Dim lProperty = GetType(T).GetProperty(aFilter.Field, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If lProperty Is Nothing Then Return True
            Dim lRaw = lProperty.GetValue(aItem)
            Dim lValue = DataStore.KeyText(lRaw)
            Dim lWanted = If(aFilter.Value, "")
            Dim lNumber As Decimal
            If TypeOf lRaw Is Decimal AndAlso Decimal.TryParse(lWanted, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, lNumber) Then lWanted = DataStore.KeyText(lNumber)
            Select Case If(aFilter.Operator, "eq").ToLowerInvariant()
                Case "neq" : Return Not lValue.Equals(lWanted, StringComparison.OrdinalIgnoreCase)
                Case "contains" : Return lValue.IndexOf(lWanted, StringComparison.OrdinalIgnoreCase) >= 0
                Case "startswith" : Return lValue.StartsWith(lWanted, StringComparison.OrdinalIgnoreCase)
                Case Else : Return lValue.Equals(lWanted, StringComparison.OrdinalIgnoreCase)
            End Select
        End Function

        ''' Rows as the OData query options filter, order and page them.
        Public Function GetHeaders(aOqo As ODataQueryOptions(Of T)) As IQueryable(Of T)
            Return CType(aOqo.ApplyTo(All().AsQueryable()), IQueryable(Of T))
        End Function

        ''' Rows that pass every filter with a Field, ordered by "Property [desc]", then paged.
        Public Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer) As ODataWrapper(Of T)
            Dim lRows = All().Where(Function(r) If(aFilters, New List(Of TaskFilterDTO)).Where(Function(f) Not String.IsNullOrEmpty(f?.Field)).All(Function(f) Matches(r, f)))
            If Not String.IsNullOrEmpty(aOrderBy) Then
                Dim lParts = aOrderBy.Split(" "c)
                Dim lProperty = GetType(T).GetProperty(lParts(0), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If lProperty IsNot Nothing Then lRows = If(lParts.Last().ToLower() = "desc", lRows.OrderByDescending(Function(r) lProperty.GetValue(r)), lRows.OrderBy(Function(r) lProperty.GetValue(r)))
            End If
            Dim lList = lRows.ToList()
            Return New ODataWrapper(Of T) With {.Count = lList.Count, .Value = lList.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Studies As Table(Of StudyFullDTO)
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Studies As Table(Of StudyFullDTO) Implements Interfaces.Factory.IBusinessObjectFactory.Studies
            Get
                Return Table(Of StudyFullDTO)()
            End Get
        End Property
    End Class
End Namespace
