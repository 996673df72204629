' Stand-in for System.Web.Http.OData.Query.ODataQueryOptions(Of T): bound from the request's query string, handing on to Microsoft.AspNet.OData 7.8.1.
Imports System.Net.Http
Imports System.Threading
Imports System.Web.Http.Controllers
Imports System.Web.Http.Metadata

Namespace System.Web.Http.OData.Query
    <QueryOptionsBinding>
    Public Class ODataQueryOptions(Of TEntity)
        Private ReadOnly mOptions As Microsoft.AspNet.OData.Query.ODataQueryOptions(Of TEntity)

        Public Sub New(aRequest As HttpRequestMessage)
            Dim lBuilder As New Microsoft.AspNet.OData.Builder.ODataConventionModelBuilder(aRequest.GetConfiguration(), True)
            lBuilder.AddEntitySet(GetType(TEntity).Name, lBuilder.AddEntityType(GetType(TEntity)))
            mOptions = New Microsoft.AspNet.OData.Query.ODataQueryOptions(Of TEntity)(New Microsoft.AspNet.OData.ODataQueryContext(lBuilder.GetEdmModel(), GetType(TEntity), Nothing), aRequest)
        End Sub

        Public Function ApplyTo(aQuery As IQueryable) As IQueryable
            Return mOptions.ApplyTo(aQuery)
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
