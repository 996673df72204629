' Stand-in for the LIMS business layer's hierarchy lookups: the parents and children of samples, requests, plates and specifications in the store.
Imports RnD.BusinessLayer.Interfaces.Model

Namespace RnD.BusinessLayer
    Partial Public Class Samples
        Public Function GetChildSamplesHeaders(aSample As Decimal?) As List(Of SampleHeaderDTO)
            Return All().Where(Function(s) Equals(s.ParentSample, aSample)).Select(Function(s) Copy(Of SampleHeaderDTO)(s)).ToList()
        End Function
        Public Function GetParentSamplesHeaders(aSample As Decimal?) As List(Of SampleHeaderDTO)
            Dim lParent = Find(aSample)?.ParentSample
            Return All().Where(Function(s) lParent IsNot Nothing AndAlso Equals(s.Id, lParent)).Select(Function(s) Copy(Of SampleHeaderDTO)(s)).ToList()
        End Function
        Public Function GetParentRequestsHeaders(aSample As Decimal?) As List(Of RequestHeaderDTO)
            Return Uow.Requests.GetParents(Find(aSample)?.Request)
        End Function
    End Class

    Partial Public Class Requests
        Public Function GetParents(aRequest As Decimal?) As List(Of RequestHeaderDTO)
            Return All().Where(Function(r) aRequest IsNot Nothing AndAlso Equals(r.Id, aRequest)).Select(Function(r) Samples.Copy(Of RequestHeaderDTO)(r)).ToList()
        End Function
        Public Function GetParentRequestHeaders(aRequest As Decimal?) As List(Of RequestHeaderDTO)
            Return GetParents(Find(aRequest)?.ParentRequest)
        End Function
    End Class

    Partial Public Class RequestService
        Public Function GetAssignedPlates(aRequest As Decimal?) As List(Of PlateFullDTO)
            Return Uow.Plates.All().Where(Function(p) Equals(p.Request, aRequest)).Select(Function(p) Samples.Copy(Of PlateFullDTO)(p)).ToList()
        End Function
    End Class

    Partial Public Class Plates
        Public Function GetParentRequests(aPlate As Decimal?) As List(Of RequestHeaderDTO)
            Return Uow.Requests.GetParents(Find(aPlate)?.Request)
        End Function
    End Class

    Partial Public Class SpecificationService
        Public Function GetParentSpecifications(aId As Decimal?, aVersion As Decimal?) As List(Of AssignedSpecificationDTO)
            Return All().Where(Function(s) s.AssignedObjects.Any(Function(o) o.TypeName.StartsWith("Specification") AndAlso Equals(o.Id, aId) AndAlso (o.Version Is Nothing OrElse Equals(o.Version, aVersion)))) _
                        .Select(Function(s) New AssignedSpecificationDTO With {.Id = s.Id, .Version = s.Version, .Description = s.Description}).ToList()
        End Function
        Public Function GetParentRequests(aId As Decimal?, aVersion As Decimal?) As List(Of RequestHeaderDTO)
            Return Uow.Requests.All().Where(Function(r) r.Specifications.Any(Function(a) Equals(a.Id, aId) AndAlso (a.Version Is Nothing OrElse Equals(a.Version, aVersion)))).Select(Function(r) Samples.Copy(Of RequestHeaderDTO)(r)).ToList()
        End Function
    End Class
End Namespace
