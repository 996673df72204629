Imports DralaRiaSuiteBackend
Imports System.Configuration
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.OData.Extensions
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Web.Routing
Imports RnD

Namespace Global.RnDSuiteBackend
''' <summary>
''' Hosts the application-wide ASP.NET events: startup wiring of MVC, Web API and OData, and
''' per-request cleanup of the unit of work that BaseHelper stores in the request's Items.
''' </summary>
Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Runs once per application domain before the first request is served. Order matters here:
    ''' every OData entity set must be added to the builder before GetEdmModel turns the builder
    ''' into the model that the route serves.
    ''' </summary>
    Sub Application_Start()
        AreaRegistration.RegisterAllAreas()

        FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters)
        RouteConfig.RegisterRoutes(RouteTable.Routes)
        BundleConfig.RegisterBundles(BundleTable.Bundles)
        ' Replaces the Web API JSON formatter's settings object with the shared one from
        ' Common.Serialization, so every JSON response, OData results included, is written with
        ' those settings.
        GlobalConfiguration.Configuration.Formatters.JsonFormatter.SerializerSettings = Common.Serialization.JsonSerializerSettings.Settings
        GlobalConfiguration.Configuration.EnableCors(New System.Web.Http.Cors.EnableCorsAttribute("*", "*", "*")) 'need to allow other domains to connect to our services when using a different front end on localhost'

        ' Applies query support to actions that return IQueryable, so no action needs its own
        ' attribute. All permits every OData option on those results, such as $filter, $orderby,
        ' $top, $skip, $select, $expand and $inlinecount.
        GlobalConfiguration.Configuration.AddODataQueryFilter(New Http.OData.EnableQueryAttribute With {.AllowedQueryOptions = Http.OData.Query.AllowedQueryOptions.All})
        ' Full exception details go only to requests from the local machine; remote callers get a
        ' generic error body.
        GlobalConfiguration.Configuration.IncludeErrorDetailPolicy = Http.IncludeErrorDetailPolicy.LocalOnly
        ' Registered for every Web API action, ahead of the optional token filter below.
        GlobalConfiguration.Configuration.Filters.Add(New Filters.ServiceFailedExceptionAttribute())
        'If the appsetting for ExternalAuthenticationEnabled is present and true,
        'then Add a filter for external authentication
        If ConfigurationManager.AppSettings("ExternalAuthenticationEnabled") IsNot Nothing AndAlso CBool(ConfigurationManager.AppSettings("ExternalAuthenticationEnabled")) Then
            'The line below suppresses the automatic creation of the HTTPContext.Current.User property
            'This stops the login dialog from displaying if the credentials are wrong and we are providing forms based authentication
            GlobalConfiguration.Configuration.SuppressHostPrincipal()
            ' Reached only when the setting exists and CBool converts it to True. A value CBool
            ' cannot convert, such as "yes", throws InvalidCastException and stops startup.
            ' Because the host principal is suppressed first, Web API authentication starts
            ' without the host's principal and the token filter can set the caller's identity.
            GlobalConfiguration.Configuration.Filters.Add(New Filters.TokenAuthenticationFilter())
        End If
        ' The convention builder infers each entity type's properties and key from the DTO
        ' classes; a type whose key cannot be inferred makes GetEdmModel throw at startup.
        Dim builder As New System.Web.Http.OData.Builder.ODataConventionModelBuilder
        AddEntitySets(builder)
        ' The model is fixed at this point; an entity set added to the builder after this call
        ' would not appear in the service.
        Dim model = builder.GetEdmModel()
        ' Map the EntitySets Odata endpoints
        GlobalConfiguration.Configuration.Routes.MapODataServiceRoute("ODataRoute", "odata", model)

        ' Marks every unobserved task exception as observed. Faulted tasks that nothing awaited
        ' then never reach the runtime's escalation policy, which could otherwise end the process;
        ' the exception itself is not recorded here.
        AddHandler TaskScheduler.UnobservedTaskException,
         Sub(sender As Object, ex As UnobservedTaskExceptionEventArgs)
             ex.SetObserved()
         End Sub
    End Sub

    Protected Sub Application_BeginRequest(aSender As Object, aEventArgs As EventArgs)
    End Sub

    Protected Sub Application_EndRequest(aSender As Object, aEventArgs As EventArgs)
        ' Picks up the factory that BaseHelper.GetFactoryObject stored for this request and
        ' disposes it, so each request's unit of work lasts only as long as the request. Requests
        ' that never created one find Nothing and skip disposal. The late-bound assignment relies
        ' on the stored object also being an IBusinessObjectFactory.
        Dim lUoW As BusinessLayer.Interfaces.Factory.IBusinessObjectFactory = Context.Items("UnitOfWork")
        If (lUoW IsNot Nothing) Then
            lUoW.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Each call maps a DTO type to an entity set whose name becomes a URL segment under the odata
    ''' prefix; for example, the Samples set below is served at odata/Samples and its items are
    ''' SampleFullDTO instances.
    ''' </summary>
    Private Sub AddEntitySets(aModelBuilder As System.Web.Http.OData.Builder.ODataConventionModelBuilder)
        'For each of the items we want to be returned as EntitySets 

        ''made this so you can query them without a single parameter'
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.AttributeDTO)("AttributesC")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.SampleFullDTO)("Samples")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.StudyFullDTO)("Studies")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.DocumentDTO)("Documents")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.WorksheetTypeHeaderDTO)("WorksheetTypes")

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.WorksheetTypeInfoProfileFullDTO)("WorksheetTypeInfoProfiles")

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.WorksheetHeaderDTO)("Worksheets")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.RequestHeaderDTO)("Requests")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.RequestTemplateHeaderDTO)("RequestTemplates")


        'The new ones

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.SampleTypeHeaderDTO)("SampleTypes")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.MethodCellHeaderDTO)("MethodCells")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.MethodFullDTO)("Methods")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ParameterFullDTO)("Parameters")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ParameterDocumentDTO)("ParameterDocuments")

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ProtocolFullDTO)("Protocols")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ProtocolConditionSetDTO)("ProtocolConditionSets")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ProtocolCellInfoProfileDTO)("ProtocolCellInfoProfiles")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ProtocolCellParameterProfileDTO)("ProtocolCellParameterProfiles")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ProtocolCellSampleTypeFullDTO)("ProtocolCellSampleTypes")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ProtocolConditionSetConditionDTO)("ProtocolConditionSetConditions")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ProtocolInfoProfileDTO)("ProtocolInfoProfiles")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ProtocolTimePointDTO)("ProtocolTimePoints")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ParameterGroupFullDTO)("ParameterGroups")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.SampleTypeParameterProfileFullDTO)("SampleTypeParameterProfiles")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.SampleTypeInfoProfileFullDTO)("SampleTypeInfoProfiles")

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.RequestTemplateRequestTemplateFullDTO)("RequestTemplateRequestTemplates")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.RequestTemplateSampleTypeFullDTO)("RequestTemplateSampleTypes")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.RequestTemplateInfoProfileFullDTO)("RequestTemplateInfoProfiles")

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.RequestTemplateRequestTemplateFullDTO)("RequestTemplateRequestTemplates")

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ParameterProfileParameterDefinitionFullDTO)("ParameterProfileParameterDefinitions")

        'Specific for Rapid and Interspec applications
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Interspec.Model.FrameInfoProfileFullDTO)("FrameInfoProfileFullDTO")

        ' The set name differs from the type: clients query odata/SpecSets to get
        ' ParameterPPSGSpecificationDTO items.
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.ParameterPPSGSpecificationDTO)("SpecSets")

        'Interspec
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Interspec.Model.SpecificationKeysDTO)("SpecificationKeysDTO")

        'Bill of Materials
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.BillOfMaterialFullDTO)("BillOfMaterialFullDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.BillOfMaterialItemFullDTO)("BillOfMaterialItemFullDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.Model.BillOfMaterialItemFullSubstitutionDTO)("BillOfMaterialItemFullSubstitutionDTO")

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationMaterialHeaderDTO)("FormulationMaterialHeaderDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationMaterialDTO)("FormulationMaterialDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationParameterDTO)("FormulationParameterDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationCalculatedParameterDTO)("FormulationCalculatedParameterDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationComponentDTO)("FormulationComponentDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationPriceDTO)("FormulationPriceDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulaWorkbenchDTO)("FormulaWorkbenchDTO")

        ' These three set names say GridLayout while their types are FormulationLayout classes;
        ' the URL uses the set name, e.g. odata/FormulationGridLayoutDTO.
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationLayoutHeaderDTO)("FormulationGridLayoutHeaderDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationLayoutDTO)("FormulationGridLayoutDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationLayoutDetailDTO)("FormulationGridLayoutDetailDTO")

        'SCC
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.SCC.Model.EnquiryFullDTO)("EnquiryFullDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.SCC.Model.CreateEnquiryDTO)("CreateEnquiryDTO")

        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationBuilderDTO)("FormulationBuilderDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationBuilderColumnDTO)("FormulationBuilderColumnDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationBuilderRowCellDTO)("FormulationBuilderRowCellDTO")
        aModelBuilder.EntitySet(Of BusinessLayer.Interfaces.FWB.Model.FormulationBuilderRowDTO)("FormulationBuilderRowDTO")
    End Sub

End Class
End Namespace
