' Stand-in for the LIMS business layer's SCC enquiries: enquiries with their info cards, created from info profiles.
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.SCC.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.SCC.Model
    Public Class EnquiryHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property Customer As String
        Public Property Status As Decimal?
    End Class

    Partial Public Class EnquiryFullDTO
        Public Property Description As String
        Public Property Customer As String
        Public Property Status As Decimal?
        Public Property InfoCards As New List(Of InfoCardFullDTO)
        Public Property TransactionId As Decimal?
    End Class

    Partial Public Class CreateEnquiryDTO
        Public Property Description As String
        Public Property Customer As String
        Public Property InfoProfiles As New List(Of GenericDTOKeys)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property SCC As SccServices
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public Function EditEnquiry(aId As Decimal?) As EnquiryFullDTO
            Return Edited(CDec(If(aId, 0D)), Function() SCC.Enquiry.GetFull(aId))
        End Function

        Public ReadOnly Property SCC As SccServices Implements Interfaces.Factory.IBusinessObjectFactory.SCC
            Get
                Return New SccServices(Me)
            End Get
        End Property
    End Class

    Public Class SccServices
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public ReadOnly Property Enquiry As EnquiryService
            Get
                Return New EnquiryService(mUow)
            End Get
        End Property
        Public ReadOnly Property EnquiryInfoCards As EnquiryService
            Get
                Return New EnquiryService(mUow)
            End Get
        End Property
    End Class

    Public Class EnquiryService
        Inherits Table(Of EnquiryFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetFull(aId As Decimal?) As EnquiryFullDTO
            Dim lEnquiry = Samples.Copy(Of EnquiryFullDTO)(Find(aId))
            If lEnquiry Is Nothing Then Throw New BusinessException($"Enquiry {aId} does not exist.")
            Return lEnquiry
        End Function
        Public Function GetLazy(aId As Decimal?) As EnquiryFullDTO
            Dim lEnquiry = GetFull(aId)
            lEnquiry.InfoCards.ForEach(Sub(c) c.InfoFields = New List(Of InfoFieldFullDTO))
            Return lEnquiry
        End Function
        Public Function GetEnquiryInfoCardsLazy(aId As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return GetLazy(aId).InfoCards.AsQueryable()
        End Function
        Public Function GetEnquiryInfoFieldsLazy(aId As Decimal?, aInfoCardNodeNumber As Decimal?) As IQueryable(Of InfoFieldFullDTO)
            Return GetFull(aId).InfoCards.Where(Function(c) Equals(c.InfoCardNodeNumber, aInfoCardNodeNumber)).SelectMany(Function(c) c.InfoFields).AsQueryable()
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aIncludeCount As Boolean) As ODataWrapper(Of EnquiryHeaderDTO)
            Dim lPage = GetHeaders(aFilters, aOrderBy, aSkip, aTake)
            Return New ODataWrapper(Of EnquiryHeaderDTO) With {.Count = If(aIncludeCount, lPage.Count, 0), .Value = lPage.Value.Select(Function(e) Samples.Copy(Of EnquiryHeaderDTO)(e)).ToList()}
        End Function

        ' A new enquiry gets an info card for each info profile given.
        Public Function Create(aEnquiry As CreateEnquiryDTO) As EnquiryFullDTO
            Dim lEnquiry = Save(New EnquiryFullDTO With {.Description = aEnquiry.Description, .Customer = aEnquiry.Customer})
            InfoCardList.Add(Uow, lEnquiry.InfoCards, aEnquiry.InfoProfiles)
            Return Samples.Copy(Of EnquiryFullDTO)(lEnquiry)
        End Function
        Public Sub Update(aEnquiry As EnquiryFullDTO, aOriginal As EnquiryFullDTO)
            Dim lEnquiry = Uow.EditEnquiry(aEnquiry.Id)
            Samples.SetDiffering(Of EnquiryFullDTO)(lEnquiry, aEnquiry, aOriginal, Function(a, b) Not Samples.Same(a, b))
        End Sub

        Public Function GetConfiguredInfoProfiles(aId As Decimal?, aVersion As Decimal?) As List(Of InfoProfileHeaderDTO)
            Return InfoCardList.Configured(Uow, GetFull(aId).InfoCards)
        End Function
        Public Function AddInfoCards(aProfiles As List(Of GenericDTOKeys), aId As Decimal?, aVersion As Decimal?) As AssignInfoCardResponseDTO
            Return InfoCardList.Add(Uow, Uow.EditEnquiry(aId).InfoCards, aProfiles)
        End Function
        Public Sub DeleteInfoCard(aCard As InfoCardHeaderDTO)
            InfoCardList.Delete(Uow.EditEnquiry(aCard.ParentID).InfoCards, aCard)
        End Sub
        Public Function GetInfoFieldsOfInfoCard(aCard As Decimal?, aNode As Decimal?, aId As Decimal?) As IEnumerable(Of InfoFieldDTO)
            Return InfoCardList.Fields(GetFull(aId).InfoCards, aCard, aNode)
        End Function
        Public Function UpdateInfoFields(aFields As List(Of InfoFieldDTO), aCard As Decimal?, aNode As Decimal?, aId As Decimal?) As List(Of InfoFieldDTO)
            Return InfoCardList.Update(Uow.EditEnquiry(aId).InfoCards, aFields, aCard, aNode)
        End Function
    End Class
End Namespace
