' Stand-in for the LIMS business layer's reports, change history and e-mail sender (messages are written as files to the EmailPickupFolder app setting's folder; no mail server is contacted).
Imports System.Configuration
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ReportHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property Type As String
        Public Property TaskId As Decimal?
    End Class

    Public Class EmailDataDTO : Inherits BaseDTO
        Public Property [To] As List(Of String)
        Public Property Subject As String
        Public Property Body As String
    End Class

    Partial Public Class HistoryDTO
        Public Property ObjectVersion As Integer?
        Public Property ContextKey As String
    End Class

    Public Class HistoryDetailsDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property History As Decimal?
        Public Property Field As String
        Public Property OldValue As String
        Public Property NewValue As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Report As ReportService
        ReadOnly Property Reports As ReportService
        ReadOnly Property EmailSender As EmailSender
        ReadOnly Property History As HistoryService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Report As ReportService Implements Interfaces.Factory.IBusinessObjectFactory.Report, Interfaces.Factory.IBusinessObjectFactory.Reports
            Get
                Return New ReportService(Me)
            End Get
        End Property
        Public ReadOnly Property EmailSender As EmailSender Implements Interfaces.Factory.IBusinessObjectFactory.EmailSender
            Get
                Return New EmailSender()
            End Get
        End Property
        Public ReadOnly Property History As HistoryService Implements Interfaces.Factory.IBusinessObjectFactory.History
            Get
                Return New HistoryService(Me)
            End Get
        End Property
    End Class

    Public Class ReportService
        Inherits Table(Of ReportHeaderDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetHeader(aId As Decimal) As ReportHeaderDTO
            Return Find(aId)
        End Function
        Public Function GetHeaders() As IEnumerable(Of ReportHeaderDTO)
            Return All()
        End Function
        Public Function GetHeaders(aType As String, aTaskId As Decimal) As IEnumerable(Of ReportHeaderDTO)
            Return All().Where(Function(r) r.Type = aType AndAlso Equals(r.TaskId, CType(aTaskId, Decimal?)))
        End Function
    End Class

    Public Class EmailSender
        Public Sub SendEmail(aEmail As EmailDataDTO)
            If aEmail Is Nothing OrElse aEmail.To Is Nothing OrElse aEmail.To.Count = 0 Then Throw New Common.Exceptions.BusinessException("The e-mail has no recipient.")
            Dim lFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("EmailPickupFolder"))
            Directory.CreateDirectory(lFolder)
            File.WriteAllText(Path.Combine(lFolder, Guid.NewGuid().ToString("N") & ".eml"), $"To: {String.Join(", ", aEmail.To)}{vbCrLf}Subject: {aEmail.Subject}{vbCrLf}{vbCrLf}{aEmail.Body}")
        End Sub
    End Class

    Public Class HistoryService
        Inherits Table(Of HistoryDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Private Function Rows(aIds As List(Of Decimal), aVersion As Integer, aType As String, aMerged As Boolean, aContextKeys As List(Of String)) As IEnumerable(Of HistoryDTO)
            Return All().Where(Function(h) h.ObjectType = aType AndAlso If(aIds, New List(Of Decimal)).Contains(If(h.ObjectId, 0D)) AndAlso (aMerged OrElse h.ObjectVersion Is Nothing OrElse h.ObjectVersion = aVersion) AndAlso (aContextKeys Is Nothing OrElse aContextKeys.Count = 0 OrElse aContextKeys.Contains(h.ContextKey))).OrderByDescending(Function(h) h.Date)
        End Function
        Public Function GetHistory(aIds As List(Of Decimal), aVersion As Integer, aType As String, aSkip As Integer, aTake As Integer, aMerged As Boolean, aContextKeys As List(Of String)) As IEnumerable(Of HistoryDTO)
            Return Rows(aIds, aVersion, aType, aMerged, aContextKeys).Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue))
        End Function
        Public Function GetHistoryCount(aIds As List(Of Decimal), aVersion As Integer, aType As String, aMerged As Boolean, aContextKeys As List(Of String)) As Integer
            Return Rows(aIds, aVersion, aType, aMerged, aContextKeys).Count()
        End Function
        ' The text is the history row as JSON; its details are the rows whose History is its Id.
        Public Function GetHistoryDetails(aDto As String) As IEnumerable(Of HistoryDetailsDTO)
            Dim lId = JObject.Parse(aDto).Value(Of Decimal?)("Id")
            Return Uow.Table(Of HistoryDetailsDTO)().All().Where(Function(d) Equals(d.History, lId))
        End Function
    End Class
End Namespace
