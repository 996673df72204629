' Stand-in for System.Web.Http.OData (the OData v3 Web API package): the types the back end names, handing on to Microsoft.AspNet.OData 7.8.1.
Imports System.Runtime.CompilerServices
Imports Microsoft.AspNet.OData.Extensions
Imports Microsoft.OData.Edm

Namespace System.Web.Http.OData
    Public Class ODataController
        Inherits Microsoft.AspNet.OData.ODataController
    End Class

    Public Class EnableQueryAttribute
        Inherits Microsoft.AspNet.OData.EnableQueryAttribute

        Public Shadows Property AllowedQueryOptions As Query.AllowedQueryOptions
            Get
                Return CType(MyBase.AllowedQueryOptions, Query.AllowedQueryOptions)
            End Get
            Set(value As Query.AllowedQueryOptions)
                MyBase.AllowedQueryOptions = CType(value, Microsoft.AspNet.OData.Query.AllowedQueryOptions)
            End Set
        End Property
    End Class
End Namespace

Namespace System.Web.Http.OData.Query
    <Flags>
    Public Enum AllowedQueryOptions
        All = Microsoft.AspNet.OData.Query.AllowedQueryOptions.All
    End Enum
End Namespace

Namespace System.Web.Http.OData.Builder
    Public Class ODataConventionModelBuilder
        Inherits Microsoft.AspNet.OData.Builder.ODataConventionModelBuilder
    End Class
End Namespace

Namespace System.Web.Http.OData.Extensions
    Public Module HttpConfigurationExtensions
        ''' Query options on plain Web API routes need the OData services registered first; v3 allowed every query option.
        <Extension>
        Public Sub AddODataQueryFilter(aConfiguration As HttpConfiguration, aQueryFilter As Filters.IActionFilter)
            aConfiguration.EnableDependencyInjection()
            aConfiguration.Count().Filter().OrderBy().Expand().Select().MaxTop(Nothing)
            Microsoft.AspNet.OData.Extensions.HttpConfigurationExtensions.AddODataQueryFilter(aConfiguration, aQueryFilter)
        End Sub

        <Extension>
        Public Sub MapODataServiceRoute(aRoutes As HttpRouteCollection, aRouteName As String, aRoutePrefix As String, aModel As IEdmModel)
            GlobalConfiguration.Configuration.MapODataServiceRoute(aRouteName, aRoutePrefix, aModel)
            ' v4 routes need the configuration initialised before their first request; v3 routes did not.
            GlobalConfiguration.Configuration.EnsureInitialized()
        End Sub
    End Module
End Namespace
