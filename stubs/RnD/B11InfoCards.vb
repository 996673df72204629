' Stand-in for the LIMS business layer's info cards on samples, requests, specifications, worksheets and plates: listing, adding and removing cards, reading and saving their fields.
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class InfoCardFullDTO
        Public Property ParentID As Decimal?
        Public Property Comment As String
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class InfoCardList
        ' The fields whose value differs from the original card's.
        Public Shared Function Changed(aCard As InfoCardFullDTO, aOriginal As InfoCardFullDTO) As List(Of InfoFieldDTO)
            Return aCard.InfoFields.Where(Function(f) IsChanged(f, aOriginal?.InfoFields)).Select(Function(f) Samples.Copy(Of InfoFieldDTO)(f)).ToList()
        End Function
        Public Shared Function IsChanged(aField As InfoFieldFullDTO, aOriginal As List(Of InfoFieldFullDTO)) As Boolean
            Return Not If(aOriginal, New List(Of InfoFieldFullDTO)).Any(Function(o) Equals(o.Id, aField.Id) AndAlso o.InfoFieldValue = aField.InfoFieldValue)
        End Function
        ' The fields of one card; none when the object has no such card.
        Public Shared Function CardFields(aCards As List(Of InfoCardFullDTO), aCard As Decimal?, aNode As Decimal?) As IQueryable(Of InfoFieldFullDTO)
            Return aCards.Where(Function(c) Equals(c.Id, aCard) AndAlso Equals(c.InfoCardNodeNumber, aNode)).SelectMany(Function(c) c.InfoFields).AsQueryable()
        End Function
        ' Grid rows: each changed field is set on the stored cards that aCardsOf gives for it; aOwnerOf names that object in the error.
        Public Shared Sub UpdateChanged(aFields As List(Of InfoFieldFullDTO), aOriginal As List(Of InfoFieldFullDTO), aCardsOf As Func(Of InfoFieldFullDTO, List(Of InfoCardFullDTO)), aOwnerOf As Func(Of InfoFieldFullDTO, String))
            For Each lField In If(aFields, New List(Of InfoFieldFullDTO)).Where(Function(f) IsChanged(f, aOriginal))
                Dim lStored = CardFields(aCardsOf(lField), lField.InfoCard, lField.InfoCardNodeNumber).FirstOrDefault(Function(f) Equals(f.Id, lField.Id))
                If lStored Is Nothing Then Throw New BusinessException($"Info field {lField.Id} is not on {aOwnerOf(lField)}.")
                lStored.InfoFieldValue = lField.InfoFieldValue
            Next
        End Sub
    End Class

    Partial Public Class SampleService
        Public Function GetConfiguredInfoProfiles(aId As Decimal?, aVersion As Decimal?) As List(Of InfoProfileHeaderDTO)
            Return InfoCardList.Configured(Uow, GetSampleInfoCards(aId).InfoCards)
        End Function
        Public Function AddInfoCards(aProfiles As List(Of GenericDTOKeys), aId As Decimal?, aVersion As Decimal?) As AssignInfoCardResponseDTO
            Return InfoCardList.Add(Uow, Uow.EditSample(aId).InfoCards, aProfiles)
        End Function
        Public Sub DeleteInfoCard(aCard As InfoCardHeaderDTO)
            InfoCardList.Delete(Uow.EditSample(aCard.ParentID).InfoCards, aCard)
        End Sub
    End Class

    Partial Public Class SampleInfoCards
        Public Function GetAll(aSample As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return Uow.Sample.GetSampleInfoCards(aSample).InfoCards.AsQueryable()
        End Function
        Public Function GetInfoFieldsOfInfoCard(aCard As Decimal?, aNode As Decimal?, aSample As Decimal?) As IEnumerable(Of InfoFieldDTO)
            Return InfoCardList.Fields(Uow.Sample.GetSampleInfoCards(aSample).InfoCards, aCard, aNode)
        End Function
        Public Function UpdateInfoFields(aFields As List(Of InfoFieldDTO), aCard As Decimal?, aNode As Decimal?, aSample As Decimal?) As List(Of InfoFieldDTO)
            Return InfoCardList.Update(Uow.EditSample(aSample).InfoCards, aFields, aCard, aNode)
        End Function
        ' A sample whose status and life cycle call for a comment takes changed cards only with one.
        Public Sub CheckCommentRequired(aCards As List(Of InfoCardFullDTO), aSample As Decimal?)
            Dim lSample = Uow.Sample.GetHeader(aSample)
            If Uow.Comment.IsCommentRequiredForReanalysis(lSample.Status, lSample.LifeCycle) AndAlso aCards.Any(Function(c) String.IsNullOrWhiteSpace(c.Comment)) Then
                Throw New BusinessException($"Sample {aSample}: changing info cards in this status requires a comment.")
            End If
        End Sub
        Public Sub UpdateInfoCards(aCards As List(Of InfoCardFullDTO), aOriginal As List(Of InfoCardFullDTO), aSample As Decimal?, aParent As SampleFullDTO)
            For i = 0 To aCards.Count - 1
                InfoCardList.Update(Uow.EditSample(aSample).InfoCards, InfoCardList.Changed(aCards(i), aOriginal(i)), aCards(i).Id, aCards(i).InfoCardNodeNumber)
            Next
        End Sub
    End Class

    Partial Public Class RequestService
        Public Function GetConfiguredInfoProfiles(aId As Decimal?, aVersion As Decimal?) As List(Of InfoProfileHeaderDTO)
            Return InfoCardList.Configured(Uow, GetFull(aId).InfoCards)
        End Function
        Public Function AddInfoCards(aProfiles As List(Of GenericDTOKeys), aId As Decimal?, aVersion As Decimal?) As AssignInfoCardResponseDTO
            Return InfoCardList.Add(Uow, Uow.EditRequest(aId).InfoCards, aProfiles)
        End Function
        Public Sub DeleteInfoCard(aCard As InfoCardHeaderDTO)
            InfoCardList.Delete(Uow.EditRequest(aCard.ParentID).InfoCards, aCard)
        End Sub
    End Class

    Partial Public Class RequestInfo
        Public Function GetInfoFieldsOfInfoCard(aCard As Decimal?, aNode As Decimal?, aRequest As Decimal?) As IEnumerable(Of InfoFieldDTO)
            Return InfoCardList.Fields(Uow.Request.GetFull(aRequest).InfoCards, aCard, aNode)
        End Function
        Public Function UpdateInfoFields(aFields As List(Of InfoFieldDTO), aCard As Decimal?, aNode As Decimal?, aRequest As Decimal?) As List(Of InfoFieldDTO)
            Return InfoCardList.Update(Uow.EditRequest(aRequest).InfoCards, aFields, aCard, aNode)
        End Function
    End Class

    Partial Public Class SpecificationService
        Public Function GetConfiguredInfoProfiles(aId As Decimal?, aVersion As Decimal?) As List(Of InfoProfileHeaderDTO)
            Return InfoCardList.Configured(Uow, Read(aId, aVersion).InfoCards)
        End Function
        Public Function AddInfoCards(aProfiles As List(Of GenericDTOKeys), aId As Decimal?, aVersion As Decimal?) As AssignInfoCardResponseDTO
            Return InfoCardList.Add(Uow, Uow.EditSpecification(aId, aVersion).InfoCards, aProfiles)
        End Function
        Public Sub DeleteInfoCard(aCard As InfoCardHeaderDTO)
            InfoCardList.Delete(Uow.EditSpecification(aCard.ParentID, aCard.ParentVersion).InfoCards, aCard)
        End Sub
    End Class

    Partial Public Class SpecificationParts
        Public Function GetInfoFieldsOfInfoCard(aCard As Decimal?, aNode As Decimal?, aId As Decimal?, aVersion As Decimal?) As IEnumerable(Of InfoFieldDTO)
            Return InfoCardList.Fields(Uow.Interspec.Specification.Read(aId, aVersion).InfoCards, aCard, aNode)
        End Function
        Public Function UpdateInfoFields(aFields As List(Of InfoFieldDTO), aCard As Decimal?, aNode As Decimal?, aId As Decimal?, aVersion As Decimal?) As List(Of InfoFieldDTO)
            Return InfoCardList.Update(Uow.EditSpecification(aId, aVersion).InfoCards, aFields, aCard, aNode)
        End Function
    End Class

    Partial Public Class WorksheetService
        Public Function GetConfiguredInfoProfiles(aId As Decimal?, aVersion As Decimal?) As List(Of InfoProfileHeaderDTO)
            Return InfoCardList.Configured(Uow, GetFull(aId).InfoCards)
        End Function
        Public Function AddInfoCards(aProfiles As List(Of GenericDTOKeys), aId As Decimal?, aVersion As Decimal?) As AssignInfoCardResponseDTO
            Return InfoCardList.Add(Uow, Uow.EditWorksheet(aId).InfoCards, aProfiles)
        End Function
        Public Sub DeleteInfoCard(aCard As InfoCardHeaderDTO)
            InfoCardList.Delete(Uow.EditWorksheet(aCard.ParentID).InfoCards, aCard)
        End Sub
    End Class

    Partial Public Class WorksheetInfo
        Public Function GetInfoFieldsOfInfoCard(aCard As Decimal?, aNode As Decimal?, aWorksheet As Decimal?) As IEnumerable(Of InfoFieldDTO)
            Return InfoCardList.Fields(Uow.Worksheet.GetFull(aWorksheet).InfoCards, aCard, aNode)
        End Function
        Public Function UpdateInfoFields(aFields As List(Of InfoFieldDTO), aCard As Decimal?, aNode As Decimal?, aWorksheet As Decimal?) As List(Of InfoFieldDTO)
            Return InfoCardList.Update(Uow.EditWorksheet(aWorksheet).InfoCards, aFields, aCard, aNode)
        End Function
    End Class

    Partial Public Class PlateService
        Public Function GetConfiguredInfoProfiles(aId As Decimal?, aVersion As Decimal?) As List(Of InfoProfileHeaderDTO)
            Return InfoCardList.Configured(Uow, GetFull(aId).InfoCards)
        End Function
        Public Function AddInfoCards(aProfiles As List(Of GenericDTOKeys), aId As Decimal?, aVersion As Decimal?) As AssignInfoCardResponseDTO
            Return InfoCardList.Add(Uow, Uow.EditPlate(aId).InfoCards, aProfiles)
        End Function
        Public Sub DeleteInfoCard(aCard As InfoCardHeaderDTO)
            InfoCardList.Delete(Uow.EditPlate(aCard.ParentID).InfoCards, aCard)
        End Sub
    End Class

    Partial Public Class PlateInfo
        Public Function GetInfoFieldsOfInfoCard(aCard As Decimal?, aNode As Decimal?, aPlate As Decimal?) As IEnumerable(Of InfoFieldDTO)
            Return InfoCardList.Fields(Uow.Plate.GetFull(aPlate).InfoCards, aCard, aNode)
        End Function
        Public Function UpdateInfoFields(aFields As List(Of InfoFieldDTO), aCard As Decimal?, aNode As Decimal?, aPlate As Decimal?) As List(Of InfoFieldDTO)
            Return InfoCardList.Update(Uow.EditPlate(aPlate).InfoCards, aFields, aCard, aNode)
        End Function
    End Class
End Namespace
