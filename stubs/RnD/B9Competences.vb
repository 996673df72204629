' Stand-in for the LIMS business layer's competences and the training request templates that teach them.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces
Imports System.Web.Http.OData.Query

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class CompetenceHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Public Class CompetenceFullDTO : Inherits CompetenceHeaderDTO
        Public Property Trainings As New List(Of RequestTemplateHeaderDTO)
    End Class

    Public Class TrainingTemplateDetailsDTO : Inherits BaseDTO
        Public Property Competence As Decimal?
        Public Property Training As Decimal?
        Public Property TrainingVersion As Decimal?
        Public Property SampleType As Decimal?
        Public Property SampleTypeVersion As Decimal?
        Public Property Counter As Integer
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Competence As CompetenceService
        ReadOnly Property CompetenceTrainingTemplates As CompetenceTrainingTemplateService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Competence As CompetenceService Implements Interfaces.Factory.IBusinessObjectFactory.Competence
            Get
                Return New CompetenceService(Me)
            End Get
        End Property
        Public ReadOnly Property CompetenceTrainingTemplates As CompetenceTrainingTemplateService Implements Interfaces.Factory.IBusinessObjectFactory.CompetenceTrainingTemplates
            Get
                Return New CompetenceTrainingTemplateService(Me)
            End Get
        End Property
    End Class

    Public Class CompetenceService
        Inherits Table(Of CompetenceFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetEmpty() As CompetenceFullDTO
            Return New CompetenceFullDTO With {.Active = True}
        End Function
        Public Function GetFull(aId As Decimal) As CompetenceFullDTO
            Return Find(aId)
        End Function
        Public Function GetActiveCompetences() As IEnumerable(Of CompetenceHeaderDTO)
            Return All().Where(Function(c) c.Active)
        End Function
        Public Function GetFilteredHeaders(aFilter As String, aSkip As Integer, aTake As Integer) As IEnumerable(Of CompetenceHeaderDTO)
            Return GetActiveCompetences().Where(Function(c) String.IsNullOrEmpty(aFilter) OrElse (c.ShortDescription & " " & c.Description).IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0).OrderBy(Function(c) c.ShortDescription).Skip(aSkip).Take(aTake)
        End Function
        Public Sub UpdateCompetence(aCompetence As CompetenceFullDTO, aOriginal As CompetenceFullDTO)
            Save(aCompetence)
        End Sub
    End Class

    ' The trainings of a competence are request templates; their details are the sample types a training request gets.
    Public Class CompetenceTrainingTemplateService
        Private ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub
        Public Function GetHeaders(aCompetenceId As Decimal) As IEnumerable(Of RequestTemplateHeaderDTO)
            Return If(Uow.Competence.Find(aCompetenceId)?.Trainings, New List(Of RequestTemplateHeaderDTO)).Select(Function(t) If(CType(Uow.Table(Of RequestTemplateFullDTO)().Find(t.Id, t.Version), RequestTemplateHeaderDTO), t))
        End Function
        Public Function GetNewTrainingDetails(aCompetenceId As Decimal, aTrainingId As Decimal, aTrainingVersion As Decimal) As IEnumerable(Of TrainingTemplateDetailsDTO)
            Return Uow.RequestTemplateSampleTypes.GetFullRelations(aTrainingId, aTrainingVersion).Select(Function(r) New TrainingTemplateDetailsDTO With {.Competence = aCompetenceId, .Training = aTrainingId, .TrainingVersion = aTrainingVersion, .SampleType = r.SampleType, .SampleTypeVersion = r.SampleTypeVersion, .Counter = r.Counter})
        End Function
        Public Function GetAllTrainingsDetails(aCompetenceId As Decimal) As IEnumerable(Of TrainingTemplateDetailsDTO)
            Return GetHeaders(aCompetenceId).SelectMany(Function(t) GetNewTrainingDetails(aCompetenceId, t.Id, t.Version))
        End Function
    End Class
End Namespace
