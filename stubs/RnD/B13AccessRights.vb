' Stand-in for the LIMS business layer's access rights of objects: rows of AccessRightDTO, each for one kind of object, the object's key (its key values joined with commas) and a user profile.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class AccessRightDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Kind As String
        Public Property ObjectKey As String
        Public Property UserProfile As Decimal?
        Public Property AccessRight As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property SampleAccessRights As AccessRightService
        ReadOnly Property PlateAccessRights As AccessRightService
        ReadOnly Property WorkflowAccessRights As AccessRightService
        ReadOnly Property SampleParameterGroupAccessRights As AccessRightService
        ReadOnly Property SampleInfoCardAccessRights As AccessRightService
        ReadOnly Property RequestInfoCardAccessRights As AccessRightService
        ReadOnly Property WorksheetInfoCardAccessRights As AccessRightService
        ReadOnly Property PlateInfoCardAccessRights As AccessRightService
        ReadOnly Property WorkflowInfoCardAccessRights As AccessRightService
        ReadOnly Property SampleParameterAccessRights As AccessRightService
        ReadOnly Property SampleParameterMethodAccessRights As AccessRightService
        ReadOnly Property RequestAccessRights As AccessRightService
        ReadOnly Property ParameterProfileAccessRights As AccessRightService
        ReadOnly Property SampleTypeAccessRights As AccessRightService
        ReadOnly Property SchedulerTemplateAccessRights As AccessRightService
        ReadOnly Property WorksheetTypeAccessRights As AccessRightService
        ReadOnly Property PlateTypeAccessRights As AccessRightService
        ReadOnly Property WorkflowTemplateAccessRights As AccessRightService
        ReadOnly Property RequestTemplateAccessRights As AccessRightService
        ReadOnly Property SchedulerAccessRights As AccessRightService
        ReadOnly Property DocumentAccessRights As AccessRightService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property SampleAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.SampleAccessRights
            Get
                Return New AccessRightService(Me, "Sample")
            End Get
        End Property
        Public ReadOnly Property PlateAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.PlateAccessRights
            Get
                Return New AccessRightService(Me, "Plate")
            End Get
        End Property
        Public ReadOnly Property WorkflowAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.WorkflowAccessRights
            Get
                Return New AccessRightService(Me, "Workflow")
            End Get
        End Property
        Public ReadOnly Property SampleParameterGroupAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameterGroupAccessRights
            Get
                Return New AccessRightService(Me, "SampleParameterGroup")
            End Get
        End Property
        Public ReadOnly Property SampleInfoCardAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.SampleInfoCardAccessRights
            Get
                Return New AccessRightService(Me, "SampleInfoCard")
            End Get
        End Property
        Public ReadOnly Property RequestInfoCardAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.RequestInfoCardAccessRights
            Get
                Return New AccessRightService(Me, "RequestInfoCard")
            End Get
        End Property
        Public ReadOnly Property WorksheetInfoCardAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetInfoCardAccessRights
            Get
                Return New AccessRightService(Me, "WorksheetInfoCard")
            End Get
        End Property
        Public ReadOnly Property PlateInfoCardAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.PlateInfoCardAccessRights
            Get
                Return New AccessRightService(Me, "PlateInfoCard")
            End Get
        End Property
        Public ReadOnly Property WorkflowInfoCardAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.WorkflowInfoCardAccessRights
            Get
                Return New AccessRightService(Me, "WorkflowInfoCard")
            End Get
        End Property
        Public ReadOnly Property SampleParameterAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameterAccessRights
            Get
                Return New AccessRightService(Me, "SampleParameter")
            End Get
        End Property
        Public ReadOnly Property SampleParameterMethodAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameterMethodAccessRights
            Get
                Return New AccessRightService(Me, "SampleParameterMethod")
            End Get
        End Property
        Public ReadOnly Property RequestAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.RequestAccessRights
            Get
                Return New AccessRightService(Me, "Request")
            End Get
        End Property
        Public ReadOnly Property ParameterProfileAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.ParameterProfileAccessRights
            Get
                Return New AccessRightService(Me, "ParameterProfile")
            End Get
        End Property
        Public ReadOnly Property SampleTypeAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeAccessRights
            Get
                Return New AccessRightService(Me, "SampleType")
            End Get
        End Property
        Public ReadOnly Property SchedulerTemplateAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.SchedulerTemplateAccessRights
            Get
                Return New AccessRightService(Me, "SchedulerTemplate")
            End Get
        End Property
        Public ReadOnly Property WorksheetTypeAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetTypeAccessRights
            Get
                Return New AccessRightService(Me, "WorksheetType")
            End Get
        End Property
        Public ReadOnly Property PlateTypeAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.PlateTypeAccessRights
            Get
                Return New AccessRightService(Me, "PlateType")
            End Get
        End Property
        Public ReadOnly Property WorkflowTemplateAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.WorkflowTemplateAccessRights
            Get
                Return New AccessRightService(Me, "WorkflowTemplate")
            End Get
        End Property
        Public ReadOnly Property RequestTemplateAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.RequestTemplateAccessRights
            Get
                Return New AccessRightService(Me, "RequestTemplate")
            End Get
        End Property
        Public ReadOnly Property SchedulerAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.SchedulerAccessRights
            Get
                Return New AccessRightService(Me, "Scheduler")
            End Get
        End Property
        Public ReadOnly Property DocumentAccessRights As AccessRightService Implements Interfaces.Factory.IBusinessObjectFactory.DocumentAccessRights
            Get
                Return New AccessRightService(Me, "Document")
            End Get
        End Property
    End Class

    Partial Public Class InterspecServices
        Public ReadOnly Property SpecificationInfoCardAccessRights As AccessRightService
            Get
                Return New AccessRightService(mUow, "SpecificationInfoCard")
            End Get
        End Property
        Public ReadOnly Property SpecificationAccessRights As AccessRightService
            Get
                Return New AccessRightService(mUow, "Specification")
            End Get
        End Property
    End Class

    Public Class AccessRightService
        Inherits Table(Of AccessRightDTO)
        Private ReadOnly mKind As String
        Public Sub New(aUow As ObjectFactory, aKind As String)
            MyBase.New(aUow)
            mKind = aKind
        End Sub
        Public Overloads Function GetHeaders(ParamArray aKey As Object()) As IEnumerable(Of AccessRightDTO)
            Dim lKey = String.Join(",", aKey.Select(AddressOf DataStore.KeyText))
            Return All().Where(Function(r) r.Kind = mKind AndAlso r.ObjectKey = lKey).OrderBy(Function(r) r.UserProfile)
        End Function
    End Class
End Namespace
