' Stand-in for the LIMS business layer's attribute definitions (versions, value lists, editing) and the attributes attached to records, types and templates.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports System.Web.Http.OData.Query

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class AttributeDTO
        Public Property ValueList As List(Of ValueListBaseDTO)
    End Class

    Partial Public Class SampleTypeParameterProfileFullDTO
        Public Property ST As Decimal?
        Public Property Version As Decimal?
        Public Property PP As Decimal?
        Public Property PP_Version As Decimal?
        Public Property Context As Decimal?
        Public Property ContextKey1 As String
        Public Property ContextKey2 As String
        Public Property ContextKey3 As String
        Public Property ContextKey4 As String
        Public Property ContextKey5 As String
        Public Property Sequence As Decimal?
    End Class

    ' An attribute value attached to an object: its owner kind, its key values joined by "/", the attribute definition and the value.
    Public Class AttributeLinkDTO
        Public Property Id As Decimal?
        Public Property Owner As String
        Public Property Key As String
        Public Property Attribute As Decimal?
        Public Property AttributeVersion As Decimal?
        Public Property Value As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Attribute As AttributeService
        ReadOnly Property PriceAttributes As AttributeLinks
        ReadOnly Property WorkflowAttributes As AttributeLinks
        ReadOnly Property MaterialAttributes As AttributeLinks
        ReadOnly Property SampleParameterGroupAttributes As AttributeLinks
        ReadOnly Property SampleInfoCardAttributes As AttributeLinks
        ReadOnly Property RequestInfoCardAttributes As AttributeLinks
        ReadOnly Property WorksheetInfoCardAttributes As AttributeLinks
        ReadOnly Property PlateInfoCardAttributes As AttributeLinks
        ReadOnly Property SpecificationInfoCardAttributes As AttributeLinks
        ReadOnly Property SampleParameterMethodAttributes As AttributeLinks
        ReadOnly Property ParameterProfileAttributes As AttributeLinks
        ReadOnly Property ParameterProfileParameterDefinitionAttributes As AttributeLinks
        ReadOnly Property SampleTypeAttributes As AttributeLinks
        ReadOnly Property SchedulerTemplateAttributes As AttributeLinks
        ReadOnly Property WorksheetTypeAttributes As AttributeLinks
        ReadOnly Property PlateTypeAttributes As AttributeLinks
        ReadOnly Property WorkflowTemplateAttributes As AttributeLinks
        ReadOnly Property SampleTypeParameterProfileAttributes As AttributeLinks
        ReadOnly Property SampleTypeInfoProfileAttributes As AttributeLinks
        ReadOnly Property RequestTemplateInfoProfileAttributes As AttributeLinks
        ReadOnly Property WorksheetTypeInfoProfileAttributes As AttributeLinks
        ReadOnly Property PlateTypeInfoProfileAttributes As AttributeLinks
        ReadOnly Property WorkflowTemplateInfoProfileAttributes As AttributeLinks
        ReadOnly Property DocumentAttributes As AttributeLinks
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Attribute As AttributeService Implements Interfaces.Factory.IBusinessObjectFactory.Attribute
            Get
                Return New AttributeService(Me)
            End Get
        End Property
        Public ReadOnly Property PriceAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.PriceAttributes
            Get
                Return New AttributeLinks(Me, "Price")
            End Get
        End Property
        Public ReadOnly Property WorkflowAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.WorkflowAttributes
            Get
                Return New AttributeLinks(Me, "Workflow")
            End Get
        End Property
        Public ReadOnly Property MaterialAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.MaterialAttributes
            Get
                Return New AttributeLinks(Me, "Material")
            End Get
        End Property
        Public ReadOnly Property SampleParameterGroupAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameterGroupAttributes
            Get
                Return New AttributeLinks(Me, "SampleParameterGroup")
            End Get
        End Property
        Public ReadOnly Property SampleInfoCardAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.SampleInfoCardAttributes
            Get
                Return New AttributeLinks(Me, "SampleInfoCard")
            End Get
        End Property
        Public ReadOnly Property RequestInfoCardAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.RequestInfoCardAttributes
            Get
                Return New AttributeLinks(Me, "RequestInfoCard")
            End Get
        End Property
        Public ReadOnly Property WorksheetInfoCardAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetInfoCardAttributes
            Get
                Return New AttributeLinks(Me, "WorksheetInfoCard")
            End Get
        End Property
        Public ReadOnly Property PlateInfoCardAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.PlateInfoCardAttributes
            Get
                Return New AttributeLinks(Me, "PlateInfoCard")
            End Get
        End Property
        Public ReadOnly Property SpecificationInfoCardAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.SpecificationInfoCardAttributes
            Get
                Return New AttributeLinks(Me, "SpecificationInfoCard")
            End Get
        End Property
        Public ReadOnly Property SampleParameterMethodAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameterMethodAttributes
            Get
                Return New AttributeLinks(Me, "SampleParameterMethod")
            End Get
        End Property
        Public ReadOnly Property ParameterProfileAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.ParameterProfileAttributes
            Get
                Return New AttributeLinks(Me, "ParameterProfile")
            End Get
        End Property
        Public ReadOnly Property ParameterProfileParameterDefinitionAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.ParameterProfileParameterDefinitionAttributes
            Get
                Return New AttributeLinks(Me, "ParameterProfileParameterDefinition")
            End Get
        End Property
        Public ReadOnly Property SampleTypeAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeAttributes
            Get
                Return New AttributeLinks(Me, "SampleType")
            End Get
        End Property
        Public ReadOnly Property SchedulerTemplateAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.SchedulerTemplateAttributes
            Get
                Return New AttributeLinks(Me, "SchedulerTemplate")
            End Get
        End Property
        Public ReadOnly Property WorksheetTypeAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetTypeAttributes
            Get
                Return New AttributeLinks(Me, "WorksheetType")
            End Get
        End Property
        Public ReadOnly Property PlateTypeAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.PlateTypeAttributes
            Get
                Return New AttributeLinks(Me, "PlateType")
            End Get
        End Property
        Public ReadOnly Property WorkflowTemplateAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.WorkflowTemplateAttributes
            Get
                Return New AttributeLinks(Me, "WorkflowTemplate")
            End Get
        End Property
        Public ReadOnly Property SampleTypeParameterProfileAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeParameterProfileAttributes
            Get
                Return New AttributeLinks(Me, "SampleTypeParameterProfile")
            End Get
        End Property
        Public ReadOnly Property SampleTypeInfoProfileAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeInfoProfileAttributes
            Get
                Return New AttributeLinks(Me, "SampleTypeInfoProfile")
            End Get
        End Property
        Public ReadOnly Property RequestTemplateInfoProfileAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.RequestTemplateInfoProfileAttributes
            Get
                Return New AttributeLinks(Me, "RequestTemplateInfoProfile")
            End Get
        End Property
        Public ReadOnly Property WorksheetTypeInfoProfileAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetTypeInfoProfileAttributes
            Get
                Return New AttributeLinks(Me, "WorksheetTypeInfoProfile")
            End Get
        End Property
        Public ReadOnly Property PlateTypeInfoProfileAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.PlateTypeInfoProfileAttributes
            Get
                Return New AttributeLinks(Me, "PlateTypeInfoProfile")
            End Get
        End Property
        Public ReadOnly Property WorkflowTemplateInfoProfileAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.WorkflowTemplateInfoProfileAttributes
            Get
                Return New AttributeLinks(Me, "WorkflowTemplateInfoProfile")
            End Get
        End Property
        Public ReadOnly Property DocumentAttributes As AttributeLinks Implements Interfaces.Factory.IBusinessObjectFactory.DocumentAttributes
            Get
                Return New AttributeLinks(Me, "Document")
            End Get
        End Property
    End Class

    Partial Public Class InterspecServices
        Public ReadOnly Property MaterialAttributes As AttributeLinks
            Get
                Return mUow.MaterialAttributes
            End Get
        End Property
        Public ReadOnly Property SpecificationInfoCardAttributes As AttributeLinks
            Get
                Return mUow.SpecificationInfoCardAttributes
            End Get
        End Property
    End Class

    Partial Public Class AttributeService
        Private Function WithValueList(aAttribute As AttributeDTO, aWithValueList As Boolean) As AttributeDTO
            If Not aWithValueList Then aAttribute.ValueList = Nothing
            Return aAttribute
        End Function
        Public Function GetFilteredHeaders(aFilter As String, aSkip As Integer, aTake As Integer) As IEnumerable(Of AttributeDTO)
            Return GetHeaders(Nothing, "ShortDescription", 0, 0, aFilter).Value.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue))
        End Function
        Public Function GetActiveHeaders() As IEnumerable(Of AttributeDTO)
            Return All().Where(Function(a) a.Active)
        End Function
        Public Overloads Function GetFull(aId As Decimal?, aVersion As Decimal?, aEvaluateValueList As Boolean, aFillTranslations As Boolean, aWithValueList As Boolean) As AttributeDTO
            Return WithValueList(GetFull(aId, aVersion), aWithValueList)
        End Function
        ' The latest version of each attribute asked for.
        Public Function GetList(aIds As List(Of Decimal)) As List(Of AttributeDTO)
            Return aIds.Select(Function(i) GetFull(i, Nothing)).ToList()
        End Function
        Public Function GetValueListForAttribute(aId As Decimal?, aVersion As Decimal?) As ValueList(Of ValueListBaseDTO)
            Return New ValueList(Of ValueListBaseDTO) With {.Values = If(GetFull(aId, aVersion).ValueList, New List(Of ValueListBaseDTO))}
        End Function
        Public Function CreateNewAttribute() As AttributeDTO
            Return New AttributeDTO With {.Version = 1D, .Active = True, .ValueList = New List(Of ValueListBaseDTO)}
        End Function
        Public Sub UpdateAttribute(aAttribute As AttributeDTO, aOriginal As AttributeDTO)
            If String.IsNullOrEmpty(aAttribute.ShortDescription) Then Throw New BusinessException("An attribute needs a short description.")
            If aAttribute.Version Is Nothing Then aAttribute.Version = 1D
            Save(aAttribute)
        End Sub
    End Class

    Public Class AttributeLinks
        Inherits Table(Of AttributeLinkDTO)
        Private ReadOnly mOwner As String
        Public Sub New(aUow As ObjectFactory, aOwner As String)
            MyBase.New(aUow)
            mOwner = aOwner
        End Sub
        ' The attribute definitions attached to the owner with these key values, each with its value.
        Public Overloads Function GetHeaders(ParamArray aKey As Object()) As List(Of AttributeDTO)
            Dim lKey = String.Join("/", aKey.Select(AddressOf DataStore.KeyText))
            Return All().Where(Function(l) l.Owner = mOwner AndAlso l.Key = lKey).Select(Function(l)
                                                                                           Dim lAttribute = Uow.Attributes.GetFull(l.Attribute, l.AttributeVersion)
                                                                                           lAttribute.Value = l.Value
                                                                                           Return lAttribute
                                                                                       End Function).ToList()
        End Function
        Public Function GetAll(ParamArray aKey As Object()) As List(Of AttributeDTO)
            Return GetHeaders(aKey)
        End Function
        Public Overloads Function GetHeaders(aContext As SampleTypeParameterProfileFullDTO) As List(Of AttributeDTO)
            With aContext
                Return GetHeaders(.ST, .Version, .PP, .PP_Version, .Context, .ContextKey1, .ContextKey2, .ContextKey3, .ContextKey4, .ContextKey5, .Sequence)
            End With
        End Function
    End Class

    Partial Public Class SampleAttributes
        Public Overloads Function GetHeaders(aSample As Decimal) As List(Of AttributeDTO)
            Return Uow.Sample.GetFull(aSample).Attributes
        End Function
    End Class

    Partial Public Class PlateInfo
        Public Overloads Function GetHeaders(aPlate As Decimal) As List(Of AttributeDTO)
            Return Uow.Plate.GetFull(aPlate).Attributes
        End Function
    End Class

    Partial Public Class RequestInfo
        Public Overloads Function GetHeaders(aRequest As Decimal) As List(Of AttributeDTO)
            Return Uow.Request.GetFull(aRequest).Attributes
        End Function
    End Class

    Partial Public Class SpecificationParts
        Public Overloads Function GetHeaders(aId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Return Uow.Interspec.Specification.Read(aId, aVersion).Attributes
        End Function
    End Class

    Partial Public Class SampleParameters
        Public Function GetAll(aSample As Decimal, aGroup As Decimal, aGroupNode As Decimal, aParameter As Decimal, aNode As Decimal) As List(Of AttributeDTO)
            Return Uow.SampleParameterAttributeLinks.GetHeaders(aSample, aGroup, aGroupNode, aParameter, aNode)
        End Function
    End Class

    Partial Public Class ObjectFactory
        Public ReadOnly Property SampleParameterAttributeLinks As AttributeLinks
            Get
                Return New AttributeLinks(Me, "SampleParameter")
            End Get
        End Property
    End Class
End Namespace
