' Stand-in for the LIMS business layer's Interspec specifications: versioned specifications with their info cards, attributes, material plants, approvals and comparisons.
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Public Class SpecificationHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
        Public Property SpecificationType As Decimal?
        Public Property Status As Decimal?
        Public Property Workspace As Decimal?
        Public Property MaterialId As Decimal?
        Public Property Plants As New List(Of String)
        Public Property TransactionId As Decimal?
    End Class

    Public Class SpecificationFullDTO : Inherits SpecificationHeaderDTO
        Public Property InfoCards As New List(Of InfoCardFullDTO)
        Public Property Attributes As New List(Of AttributeDTO)
    End Class

    Public Class SpecificationGridRowDTO : Inherits SpecificationFullDTO
        Public Property ShouldSaveChanges As Boolean
        Public Property InfoFields As New List(Of InfoFieldFullDTO)
    End Class

    Public Class SpecificationInfoCardCompare
        Public Property InfoCard As Decimal?
        Public Property OriginalInfoCardNodeNumber As Decimal?
        Public Property ComparedInfoCardNodeNumber As Decimal?
        Public Property IsEqual As Boolean
    End Class

    Public Class MaterialPlantsDTO
        Public Property Id As Decimal?
        Public Property Plants As List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class InfoCardFullDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
    End Class

    Partial Public Class InfoFieldFullDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
    End Class

    Partial Public Class BillOfMaterialFullDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
    End Class

    ' An approval configured for a specification type: the user who signs off its specifications in a status.
    Public Class ApprovalStatusInfo
        Public Property Id As Decimal?
        Public Property SpecificationType As Decimal?
        Public Property Status As Decimal?
        Public Property User As String
    End Class

    Public Class BaseStatusDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class UserStatusApproval
        Public Property Id As Decimal?
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
        Public Property Status As Decimal?
        Public Property User As String
        Public Property ApprovedOn As Date?
    End Class

    Public Class ApprovalInfo
        Public Property Specification As Decimal?
        Public Property Version As Decimal?
        Public Property Status As Decimal?
        Public Property PendingUsers As List(Of String)
        Public Property ApprovedUsers As List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Private ReadOnly mEditedSpecifications As New Dictionary(Of String, SpecificationFullDTO)

        Public Function EditSpecification(aId As Decimal?, aVersion As Decimal?) As SpecificationFullDTO
            Dim lKey = DataStore.KeyText(aId) & "/" & DataStore.KeyText(aVersion)
            Dim lSpecification As SpecificationFullDTO = Nothing
            If Not mEditedSpecifications.TryGetValue(lKey, lSpecification) Then
                lSpecification = Samples.Copy(Of SpecificationFullDTO)(Table(Of SpecificationFullDTO)().Find(aId, aVersion))
                If lSpecification Is Nothing Then Throw New BusinessException($"Specification {aId} version {aVersion} does not exist.")
                Table(Of SpecificationFullDTO)().Save(lSpecification)
                mEditedSpecifications(lKey) = lSpecification
            End If
            Return lSpecification
        End Function
    End Class

    Partial Public Class InterspecServices
        Public ReadOnly Property Specification As SpecificationService
            Get
                Return New SpecificationService(mUow)
            End Get
        End Property
        Public ReadOnly Property SpecificationInfoCards As SpecificationParts
            Get
                Return New SpecificationParts(mUow)
            End Get
        End Property
        Public ReadOnly Property SpecificationInfoField As SpecificationParts
            Get
                Return New SpecificationParts(mUow)
            End Get
        End Property
        Public ReadOnly Property SpecificationAttributes As SpecificationParts
            Get
                Return New SpecificationParts(mUow)
            End Get
        End Property
        Public ReadOnly Property Material As MaterialService
            Get
                Return New MaterialService(mUow)
            End Get
        End Property
    End Class

    Public Class SpecificationService
        Inherits Table(Of SpecificationFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function Read(aId As Decimal?, aVersion As Decimal?) As SpecificationFullDTO
            Dim lSpecification = Samples.Copy(Of SpecificationFullDTO)(Find(aId, aVersion))
            If lSpecification Is Nothing Then Throw New BusinessException($"Specification {aId} version {aVersion} does not exist.")
            lSpecification.Plants = If(Uow.Table(Of MaterialPlantsDTO)().Find(lSpecification.MaterialId)?.Plants, New List(Of String))
            Return lSpecification
        End Function

        Private Function Listed(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aExpression As String, aWorkspaceId As Decimal?) As IEnumerable(Of SpecificationFullDTO)
            Return GetHeaders(aFilters, aOrderBy, 0, 0).Value.Where(Function(s) (aWorkspaceId Is Nothing OrElse Equals(s.Workspace, aWorkspaceId)) AndAlso
                (String.IsNullOrEmpty(aExpression) OrElse If(s.Description, "").IndexOf(aExpression, StringComparison.OrdinalIgnoreCase) >= 0)).Select(Function(s) Read(s.Id, s.Version))
        End Function

        Private Shared Function Page(Of T)(aRows As IEnumerable(Of T), aSkip As Integer, aTake As Integer) As ODataWrapper(Of T)
            Dim lRows = aRows.ToList()
            Return New ODataWrapper(Of T) With {.Count = lRows.Count, .Value = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function

        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aIncludeCount As Boolean, aWorkspaceIds As List(Of Decimal), aExpression As String, aWorkspaceId As Decimal?) As ODataWrapper(Of SpecificationFullDTO)
            Return Page(Listed(aFilters, aOrderBy, aExpression, aWorkspaceId).Where(Function(s) If(aWorkspaceIds, New List(Of Decimal)).Count = 0 OrElse aWorkspaceIds.Contains(CDec(If(s.Workspace, 0D)))), aSkip, aTake)
        End Function

        ' Specifications waiting for the signed-in user's approval.
        Public Function GetSpecificationsToApprove(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aExpression As String, aWorkspaceId As Decimal?) As ODataWrapper(Of SpecificationHeaderDTO)
            Dim lRows = Listed(aFilters, aOrderBy, aExpression, aWorkspaceId).Where(Function(s) GetSpecificationPendingApprovals(s.Id, s.Version).PendingUsers.Contains(Uow.User.DatabaseUser))
            Return Page(lRows.Select(Function(s) Samples.Copy(Of SpecificationHeaderDTO)(s)), aSkip, aTake)
        End Function

        Public Sub UpdateStandardProperties(aSpecification As SpecificationGridRowDTO, aOriginal As SpecificationGridRowDTO)
            Dim lSpecification = Uow.EditSpecification(aSpecification.Id, aSpecification.Version)
            For Each lProperty In GetType(SpecificationHeaderDTO).GetProperties().Where(Function(p) p.CanWrite AndAlso Not {"Id", "Version", "TypeName", "TransactionId", "Plants"}.Contains(p.Name))
                If Samples.Changed(lProperty.GetValue(aSpecification), lProperty.GetValue(aOriginal)) Then lProperty.SetValue(lSpecification, lProperty.GetValue(aSpecification))
            Next
        End Sub

        Public Function GetSpecificationInfoCards(aId As Decimal?, aVersion As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return Read(aId, aVersion).InfoCards.AsQueryable()
        End Function

        Public Function GetSpecificationInfoCardsLazy(aId As Decimal?, aVersion As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return GetSpecificationInfoCards(aId, aVersion).Select(Function(c) New InfoCardFullDTO With {.Id = c.Id, .InfoCardNodeNumber = c.InfoCardNodeNumber, .Specification = aId, .SpecificationVersion = aVersion})
        End Function

        Public Function GetSpecificationInfoFieldsLazy(aId As Decimal?, aVersion As Decimal?, aInfoCardNodeNumber As Decimal?) As IQueryable(Of InfoFieldFullDTO)
            Return GetSpecificationInfoCards(aId, aVersion).Where(Function(c) Equals(c.InfoCardNodeNumber, aInfoCardNodeNumber)).SelectMany(Function(c) c.InfoFields)
        End Function

        Public Function GetSpecificationInfoFieldsOfTypeBoMLazy(aSpecValue As String, aVersion As Decimal?) As IQueryable(Of BillOfMaterialFullDTO)
            Return Uow.Table(Of BillOfMaterialFullDTO)().All().Where(Function(b) DataStore.KeyText(b.Specification) = aSpecValue AndAlso Equals(b.SpecificationVersion, aVersion)).AsQueryable()
        End Function

        ' Info cards are paired by info card id; a pair is equal when its fields hold the same values.
        Public Function CompareSpecificationInfoCards(aOriginalId As Decimal?, aOriginalVersion As Decimal?, aComparedId As Decimal?, aComparedVersion As Decimal?) As List(Of SpecificationInfoCardCompare)
            Dim lOriginal = Read(aOriginalId, aOriginalVersion).InfoCards
            Dim lCompared = Read(aComparedId, aComparedVersion).InfoCards
            Return lOriginal.Select(Function(c) c.Id).Union(lCompared.Select(Function(c) c.Id)).Select(Function(i)
                                                                                                         Dim lLeft = lOriginal.FirstOrDefault(Function(c) Equals(c.Id, i))
                                                                                                         Dim lRight = lCompared.FirstOrDefault(Function(c) Equals(c.Id, i))
                                                                                                         Return New SpecificationInfoCardCompare With {.InfoCard = i, .OriginalInfoCardNodeNumber = lLeft?.InfoCardNodeNumber, .ComparedInfoCardNodeNumber = lRight?.InfoCardNodeNumber,
                                                                                                             .IsEqual = lLeft IsNot Nothing AndAlso lRight IsNot Nothing AndAlso Samples.Same(lLeft.InfoFields.Select(Function(f) {f.Id, f.InfoFieldValue}), lRight.InfoFields.Select(Function(f) {f.Id, f.InfoFieldValue}))}
                                                                                                     End Function).ToList()
        End Function

        Public Function GetConfigApprovals(aId As Decimal?, aVersion As Decimal?) As List(Of ApprovalStatusInfo)
            Dim lType = Read(aId, aVersion).SpecificationType
            Return Uow.Table(Of ApprovalStatusInfo)().All().Where(Function(a) Equals(a.SpecificationType, lType)).ToList()
        End Function

        Public Function GetApprovalStatuses(aId As Decimal?, aVersion As Decimal?) As List(Of BaseStatusDTO)
            Dim lStatuses = GetConfigApprovals(aId, aVersion).Select(Function(a) a.Status).ToList()
            Return Uow.Table(Of BaseStatusDTO)().All().Where(Function(s) lStatuses.Contains(s.Id)).ToList()
        End Function

        Public Function GetUsersThatApprovedSpec(aId As Decimal?, aVersion As Decimal?) As IQueryable(Of UserStatusApproval)
            Return Uow.Table(Of UserStatusApproval)().All().Where(Function(a) Equals(a.Specification, aId) AndAlso Equals(a.SpecificationVersion, aVersion)).AsQueryable()
        End Function

        ' The configured approvers of the specification's current status who have not approved it yet.
        Public Function GetSpecificationPendingApprovals(aId As Decimal?, aVersion As Decimal?) As ApprovalInfo
            Dim lStatus = Read(aId, aVersion).Status
            Dim lApproved = GetUsersThatApprovedSpec(aId, aVersion).Where(Function(a) Equals(a.Status, lStatus)).Select(Function(a) a.User).ToList()
            Dim lPending = GetConfigApprovals(aId, aVersion).Where(Function(a) Equals(a.Status, lStatus) AndAlso Not lApproved.Contains(a.User)).Select(Function(a) a.User).ToList()
            Return New ApprovalInfo With {.Specification = aId, .Version = aVersion, .Status = lStatus, .PendingUsers = lPending, .ApprovedUsers = lApproved}
        End Function
    End Class

    ' Info cards, info fields and attributes of specifications; each written into the specification it names.
    Public Class SpecificationParts
        Inherits Table(Of SpecificationFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function EditCard(aId As Decimal?, aVersion As Decimal?, aCard As Decimal?, aNode As Decimal?) As InfoCardFullDTO
            Dim lCard = Uow.EditSpecification(aId, aVersion).InfoCards.FirstOrDefault(Function(c) Equals(c.Id, aCard) AndAlso Equals(c.InfoCardNodeNumber, aNode))
            If lCard Is Nothing Then Throw New BusinessException($"Info card {aCard} ({aNode}) is not on specification {aId} version {aVersion}.")
            Return lCard
        End Function

        Public Sub UpdateInfoFields(aFields As List(Of InfoFieldFullDTO), aOriginal As List(Of InfoFieldFullDTO))
            For Each lField In If(aFields, New List(Of InfoFieldFullDTO)).Where(Function(f) Not If(aOriginal, New List(Of InfoFieldFullDTO)).Any(Function(o) Equals(o.Id, f.Id) AndAlso o.InfoFieldValue = f.InfoFieldValue))
                Dim lStored = EditCard(lField.Specification, lField.SpecificationVersion, lField.InfoCard, lField.InfoCardNodeNumber).InfoFields.FirstOrDefault(Function(f) Equals(f.Id, lField.Id))
                If lStored Is Nothing Then Throw New BusinessException($"Info field {lField.Id} is not on specification {lField.Specification}.")
                lStored.InfoFieldValue = lField.InfoFieldValue
            Next
        End Sub

        Public Sub UpdateAttributes(aSpecification As SpecificationFullDTO, aOriginal As SpecificationFullDTO)
            If Samples.Changed(aSpecification.Attributes, aOriginal.Attributes) Then Uow.EditSpecification(aSpecification.Id, aSpecification.Version).Attributes = aSpecification.Attributes
        End Sub

        Public Sub UpdateInfoCards(aCards As List(Of InfoCardFullDTO), aOriginal As List(Of InfoCardFullDTO), aFields As Object, aSpecification As SpecificationFullDTO)
            For i = 0 To aCards.Count - 1
                Dim lCard = aCards(i)
                Dim lFields = lCard.InfoFields.Select(Function(f) Samples.Copy(Of InfoFieldFullDTO)(f)).ToList()
                lFields.ForEach(Sub(f)
                                    f.Specification = lCard.Specification : f.SpecificationVersion = lCard.SpecificationVersion
                                    f.InfoCard = lCard.Id : f.InfoCardNodeNumber = lCard.InfoCardNodeNumber
                                End Sub)
                EditCard(lCard.Specification, lCard.SpecificationVersion, lCard.Id, lCard.InfoCardNodeNumber)
                UpdateInfoFields(lFields, aOriginal(i)?.InfoFields)
            Next
        End Sub
    End Class

    ' The plants of a material, as specification grid rows show them.
    Partial Public Class MaterialService
        Protected ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub

        Public Sub UpdateSpecificationPlants(aMaterialId As Decimal?, aPlants As List(Of String), aOriginal As List(Of String))
            If aMaterialId IsNot Nothing AndAlso Samples.Changed(aPlants, aOriginal) Then Uow.Table(Of MaterialPlantsDTO)().Save(New MaterialPlantsDTO With {.Id = aMaterialId, .Plants = aPlants})
        End Sub
    End Class
End Namespace
