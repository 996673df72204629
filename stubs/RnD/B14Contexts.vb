' Stand-in for the LIMS business layer's contexts with their keys, and its check of query text.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ContextDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class ContextKeyDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Context As Decimal?
        Public Property Description As String
        Public Property IsNullable As Boolean
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Context As ContextService
        ReadOnly Property SqlQueryMethods As SqlQueryMethods
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Context As ContextService Implements Interfaces.Factory.IBusinessObjectFactory.Context
            Get
                Return New ContextService(Me)
            End Get
        End Property
        Public ReadOnly Property SqlQueryMethods As SqlQueryMethods Implements Interfaces.Factory.IBusinessObjectFactory.SqlQueryMethods
            Get
                Return New SqlQueryMethods()
            End Get
        End Property
    End Class

    Public Class ContextService
        Inherits Table(Of ContextDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        ' A nullable list starts with an empty context, to choose none.
        Public Function GetContextList(aIsNullable As Boolean) As IQueryable(Of ContextDTO)
            Dim lList = All()
            If aIsNullable Then lList.Insert(0, New ContextDTO With {.Description = ""})
            Return lList.AsQueryable()
        End Function
        Public Function GetContextDetails(aContextId As Decimal, aNullables As Boolean) As IQueryable(Of ContextKeyDTO)
            Return Uow.Table(Of ContextKeyDTO)().All().Where(Function(k) k.Context = aContextId AndAlso (aNullables OrElse Not k.IsNullable)).AsQueryable()
        End Function
    End Class

    Public Class SqlQueryMethods
        ' A query is valid when it is one SELECT ... FROM statement.
        Public Sub ValidateQuery(aQuery As String)
            Dim lText = If(aQuery, "").Trim().TrimEnd(";"c)
            If Not lText.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) OrElse lText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) < 0 OrElse lText.Contains(";") Then
                Throw New BusinessException("The query must be one SELECT statement.")
            End If
        End Sub
    End Class
End Namespace
