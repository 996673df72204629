' Stands in for the row counts of the paged list grids: each counts the rows its grid's header query gives, unpaged.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums

Namespace RnD.BusinessLayer
    Partial Public Class SampleParameterMethods
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As List(Of MethodHeaderDTO), aExpression As String) As Integer
            Return GetSampleMethodsHeaders(aFilters, aOrderBy, 0, 0, aScanned, Nothing, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class EquipmentService
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aExpression As String) As Integer
            Return GetHeadersForOpenWizard(aFilters, aOrderBy, 0, 0, Nothing, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class ChartService
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, aOrderBy, 0, 0, aScanned, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class Requests
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String, aWorkspaceId As Decimal?) As Integer
            Return GetHeaders(aFilters, Nothing, aOrderBy, 0, 0, aScanned, Nothing, aExpression, aWorkspaceId).Value.Count
        End Function
    End Class
    Partial Public Class SchedulerService
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, Nothing, aOrderBy, 0, 0, aScanned, Nothing, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class SchedulerTemplateService
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, Nothing, aOrderBy, 0, 0, aScanned, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class Samples
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String, aWorkspaceId As Decimal?) As Integer
            Return GetHeaders(aFilters, Nothing, aOrderBy, 0, 0, aScanned, Nothing, aExpression, aWorkspaceId).Value.Count
        End Function
    End Class
    Partial Public Class Worksheets
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, Nothing, aOrderBy, 0, 0, aScanned, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class Plates
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, Nothing, aOrderBy, 0, 0, aScanned, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class WorkflowService
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, aOrderBy, 0, 0, aScanned, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class SpecificationService
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String, aWorkspaceId As Decimal?) As Integer
            Return GetHeaders(aFilters, Nothing, aOrderBy, 0, 0, True, Nothing, aExpression, aWorkspaceId).Value.Where(Function(s) If(aScanned, {}).Length = 0 OrElse aScanned.Contains(If(s.Id, 0D))).Count()
        End Function
        Public Function GetApprovalCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String, aWorkspaceId As Decimal?) As Integer
            Return GetSpecificationsToApprove(aFilters, aOrderBy, 0, 0, aExpression, aWorkspaceId).Value.Where(Function(s) If(aScanned, {}).Length = 0 OrElse aScanned.Contains(If(s.Id, 0D))).Count()
        End Function
    End Class
    Partial Public Class MaterialService
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, Nothing, aOrderBy, 0, 0, True, Nothing, aExpression).Value.Where(Function(m) If(aScanned, {}).Length = 0 OrElse aScanned.Contains(If(m.Id, 0D))).Count()
        End Function
    End Class
    Partial Public Class SampleTypes
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, aOrderBy, 0, 0, aScanned, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class RequestTemplates
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetHeaders(aFilters, aOrderBy, 0, 0, aScanned, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class WorksheetTypes
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return GetActiveHeaders(aFilters, aOrderBy, 0, 0, aScanned, aExpression).Value.Count
        End Function
    End Class
    Partial Public Class Prices
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aExpression As String) As Integer
            Return GetHeadersForOpenWizard(aFilters, Nothing, aOrderBy, 0, 0, aExpression).Value.Count
        End Function
    End Class
End Namespace
