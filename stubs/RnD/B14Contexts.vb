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
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Context As ContextService Implements Interfaces.Factory.IBusinessObjectFactory.Context
            Get
                Return New ContextService(Me)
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
End Namespace
