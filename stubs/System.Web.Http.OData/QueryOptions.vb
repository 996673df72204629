' Stand-in for System.Web.Http.OData.Query.ODataQueryOptions(Of T): bound from the request's query string, handing on to Microsoft.AspNet.OData 7.8.1.
Imports System.Net.Http
Imports System.Threading
Imports System.Web.Http.Controllers
Imports System.Web.Http.Metadata

Namespace System.Web.Http.OData.Query
    <QueryOptionsBinding>
    Public Class ODataQueryOptions(Of TEntity)
        Inherits Microsoft.AspNet.OData.Query.ODataQueryOptions(Of TEntity)

        ' Being the library's type, an action that takes it applies the options itself: the global query filter leaves that action out.
        Public Sub New(aRequest As HttpRequestMessage)
            ' Unlike the v3 class, whose constructor takes an ODataQueryContext as well as the
            ' request, this one takes only the request and builds its context from TEntity alone.
            MyBase.New(Context(aRequest), aRequest)
        End Sub

        Private Shared Function Context(aRequest As HttpRequestMessage) As Microsoft.AspNet.OData.ODataQueryContext
            Dim lBuilder As New Microsoft.AspNet.OData.Builder.ODataConventionModelBuilder(aRequest.GetConfiguration(), True)
            lBuilder.AddEntitySet(GetType(TEntity).Name, lBuilder.AddEntityType(GetType(TEntity)))
            Return New Microsoft.AspNet.OData.ODataQueryContext(lBuilder.GetEdmModel(), GetType(TEntity), Nothing)
        End Function
    End Class

    Public Class QueryOptionsBindingAttribute
        Inherits ParameterBindingAttribute

        Public Overrides Function GetBinding(aParameter As HttpParameterDescriptor) As HttpParameterBinding
            Return New QueryOptionsBinding(aParameter)
        End Function

        Private Class QueryOptionsBinding
            Inherits HttpParameterBinding
            Public Sub New(aParameter As HttpParameterDescriptor)
                MyBase.New(aParameter)
            End Sub

            Public Overrides Function ExecuteBindingAsync(aMetadataProvider As ModelMetadataProvider, aActionContext As HttpActionContext, aCancellationToken As CancellationToken) As Task
                SetValue(aActionContext, Activator.CreateInstance(Descriptor.ParameterType, aActionContext.Request))
                Return Task.FromResult(0)
            End Function
        End Class
    End Class
End Namespace
