' Stand-in for the LIMS business layer's custom action-bar buttons: stored buttons, each running a generic custom function over the selected objects' ids.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces
Imports RnD.CustomFunctionTypes
Imports RnD.Common.Exceptions

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ActionBarButtonMetadataDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property CustomFunction As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property ActionBar As ActionBarService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property ActionBar As ActionBarService Implements Interfaces.Factory.IBusinessObjectFactory.ActionBar
            Get
                Return New ActionBarService(Me)
            End Get
        End Property
    End Class

    Public Class ActionBarService
        Inherits Table(Of ActionBarButtonMetadataDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetCustomActionBarButtons() As List(Of ActionBarButtonMetadataDTO)
            Return All().OrderBy(Function(b) b.Id).ToList()
        End Function
        Public Function ExecuteActionBarCustomFunction(aShortDescription As String, aSelected As List(Of IBaseDTO)) As Object
            Dim lButton = All().FirstOrDefault(Function(b) String.Equals(b.ShortDescription, aShortDescription, StringComparison.OrdinalIgnoreCase))
            If lButton Is Nothing Then Throw New BusinessException($"Action bar button {aShortDescription} does not exist.")
            Dim lFunction = Uow.CustomFunctionResolver.GetRequired(Of IGenericFunction)(lButton.CustomFunction)
            Return aSelected.Where(Function(d) d IsNot Nothing).Select(Function(d) lFunction.Execute(DataStore.KeyText(DataStore.KeyOf(d)(0)))).ToList()
        End Function
    End Class
End Namespace
