' Stand-in for the LIMS business layer's Interspec specifications: versioned specifications with their info cards, attributes, material plants, approvals and comparisons.
Imports System.Web.Http.OData.Query
Imports KellermanSoftware.CompareNetObjects
Imports RnD.BusinessLayer.Interfaces.Interspec.Compare.Model
Imports RnD.BusinessLayer.Interfaces.Interspec.Declaration
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Search.Model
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
        Public Property Frame As Decimal?
        Public Property FrameVersion As Decimal?
        Public Property PlannedEffectiveDate As DateTimeOffset?
        Public Property TransactionId As Decimal?
    End Class

    Public Class SpecificationFullDTO : Inherits SpecificationHeaderDTO
        Public Property InfoCards As New List(Of InfoCardFullDTO)
        Public Property Attributes As New List(Of AttributeDTO)
        Public Property AssignedObjects As New List(Of GenericDTOKeys)
        Public Property Components As New List(Of ComponentFullDTO)
        Public Property UNIQUE_ID As Decimal?
        Public Property SourceSpecification As Decimal?
        Public Property SourceVersion As Decimal?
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

    Public Class SpecificationDescribedKeysDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
    End Class

    Public Class CreateSpecificationDTO : Inherits BaseDTO
        Public Property Description As String
        Public Property SpecificationType As Decimal?
        Public Property Frame As Decimal?
        Public Property FrameVersion As Decimal?
        Public Property Workspace As Decimal?
        Public Property MaterialId As Decimal?
    End Class

    Public Class SourceSpecificationDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
    End Class

    Public Class AssignObjectToSpecificationResponseDTO : Inherits BaseDTO
        Public Property Specification As Decimal?
        Public Property Version As Decimal?
        Public Property AssignedObjects As List(Of GenericDTOKeys)
    End Class

    Public Class MultipleCreateNewVersionResult
        Public Property Created As New List(Of SpecificationKeysDTO)
        Public Property Refused As New List(Of SpecificationKeysDTO)
    End Class

    Public Class DeleteSpecificationResult
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Deleted As Boolean
        Public Property Message As String
    End Class

    Public Class SpecItemsValueDTO
        Public Property MaterialList As List(Of SpecificationKeysDTO)
        Public Property ItemList As List(Of String)
    End Class

    Partial Public Class SpecificationKeysDTO
        Public Property Version As Decimal?
    End Class

    Public Class MaterialPlantsDTO
        Public Property Id As Decimal?
        Public Property Plants As List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.Compare.Model
    Public Class SpecificationInfoFieldCompare
        Public Property InfoField As Decimal?
        Public Property OriginalValue As String
        Public Property ComparedValue As String
        Public Property IsEqual As Boolean
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Search.Model
    Public Class ODataResult(Of T)
        Public Property Count As Integer
        Public Property Items As List(Of T)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class GenericDTOKeys
        Public Property Version As Decimal?
    End Class

    Partial Public Class ParameterPPSGSpecificationDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
        Public Property Item As String
        Public Property Value As String
    End Class

    Partial Public Class InfoCardFullDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
    End Class

    Partial Public Class InfoFieldFullDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
        Public Property Calculation As String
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
        Public Function EditSpecification(aId As Decimal?, aVersion As Decimal?) As SpecificationFullDTO
            Return Edited(DataStore.KeyText(aId) & "/" & DataStore.KeyText(aVersion), Function()
                                                                                          Dim lSpecification = Samples.Copy(Of SpecificationFullDTO)(Table(Of SpecificationFullDTO)().Find(aId, aVersion))
                                                                                          If lSpecification Is Nothing Then Throw New BusinessException($"Specification {aId} version {aVersion} does not exist.")
                                                                                          Return lSpecification
                                                                                      End Function)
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
            Samples.SetDiffering(Of SpecificationHeaderDTO)(lSpecification, aSpecification, aOriginal, AddressOf Samples.Changed, "Version", "Plants")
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

        Public Function GetFull(aId As Decimal?, aVersion As Decimal?) As SpecificationFullDTO
            Return Read(aId, aVersion)
        End Function

        Public Function GetHeader(aId As Decimal?, aVersion As Decimal?) As SpecificationHeaderDTO
            Return Samples.Copy(Of SpecificationHeaderDTO)(Read(aId, aVersion))
        End Function

        Public Function GetLazy(aId As Decimal?, aVersion As Decimal?) As SpecificationFullDTO
            Dim lSpecification = Read(aId, aVersion)
            lSpecification.InfoCards = GetSpecificationInfoCardsLazy(aId, aVersion).ToList()
            Return lSpecification
        End Function

        Public Function GetSpecificationAndAttributes(aId As Decimal?, aVersion As Decimal?) As SpecificationFullDTO
            Dim lSpecification = Read(aId, aVersion)
            lSpecification.InfoCards = New List(Of InfoCardFullDTO)
            Return lSpecification
        End Function

        Public Function GetSpecifications() As IEnumerable(Of SpecificationHeaderDTO)
            Return All().Select(Function(s) Samples.Copy(Of SpecificationHeaderDTO)(s)).ToList()
        End Function

        Public Function GetSpecificationsWithVersionFiltered(aOptions As ODataQueryOptions(Of SpecificationDescribedKeysDTO)) As ODataResult(Of SpecificationDescribedKeysDTO)
            Dim lItems = CType(aOptions.ApplyTo(All().Select(Function(s) Samples.Copy(Of SpecificationDescribedKeysDTO)(s)).AsQueryable()), IQueryable(Of SpecificationDescribedKeysDTO)).ToList()
            Return New ODataResult(Of SpecificationDescribedKeysDTO) With {.Count = lItems.Count, .Items = lItems}
        End Function

        ' The highest version of each specification only.
        Public Function GetSpecificationsFiltered(aOptions As ODataQueryOptions(Of SpecificationDescribedKeysDTO)) As ODataResult(Of SpecificationDescribedKeysDTO)
            Dim lLatest = All().GroupBy(Function(s) s.Id).Select(Function(g) Samples.Copy(Of SpecificationDescribedKeysDTO)(g.OrderBy(Function(s) s.Version).Last())).AsQueryable()
            Dim lItems = CType(aOptions.ApplyTo(lLatest), IQueryable(Of SpecificationDescribedKeysDTO)).ToList()
            Return New ODataResult(Of SpecificationDescribedKeysDTO) With {.Count = lItems.Count, .Items = lItems}
        End Function

        Public Function GetSpecificationPED(aId As Decimal?, aVersion As Decimal?) As DateTimeOffset
            Dim lDate = Read(aId, aVersion).PlannedEffectiveDate
            If lDate Is Nothing Then Throw New BusinessException($"Specification {aId} version {aVersion} has no planned effective date.")
            Return lDate.Value
        End Function

        Public Function GetSpecificationTypes() As List(Of SpecificationTypeDTO)
            Return Uow.Table(Of SpecificationTypeFullDTO)().All().Cast(Of SpecificationTypeDTO).ToList()
        End Function

        Public Function GetSourceSpecificationData(aId As Decimal?, aVersion As Decimal?) As SourceSpecificationDTO
            Dim lSpecification = Read(aId, aVersion)
            Return If(lSpecification.SourceSpecification Is Nothing, Nothing, Samples.Copy(Of SourceSpecificationDTO)(Read(lSpecification.SourceSpecification, lSpecification.SourceVersion)))
        End Function

        Public Function GetSpecFromBomItem(aItem As Decimal?) As SpecificationHeaderDTO
            Dim lItem = Uow.Table(Of BillOfMaterialFullDTO)().All().SelectMany(Function(b) b.Items).FirstOrDefault(Function(i) Equals(i.Id, aItem))
            If lItem Is Nothing Then Throw New BusinessException($"Bill of material item {aItem} does not exist.")
            Return GetHeader(lItem.Specification, lItem.SpecificationVersion)
        End Function

        ' A new specification, a new version or a copy is stored with the next unique id.
        Private Function Store(aSpecification As SpecificationFullDTO) As SpecificationFullDTO
            aSpecification.TransactionId = Nothing
            aSpecification.UNIQUE_ID = All().Select(Function(s) If(s.UNIQUE_ID, 0D)).DefaultIfEmpty(0D).Max() + 1
            Save(aSpecification)
            Return Samples.Copy(Of SpecificationFullDTO)(aSpecification)
        End Function

        Public Function Create(aFrameObject As CreateSpecificationDTO) As SpecificationFullDTO
            Dim lSpecification = Samples.Copy(Of SpecificationFullDTO)(aFrameObject)
            lSpecification.Version = 1
            Return Store(lSpecification)
        End Function

        Public Function CreateNewVersion(aId As Decimal?, aVersion As Decimal?) As SpecificationFullDTO
            Dim lSpecification = Read(aId, aVersion)
            lSpecification.Version = All().Where(Function(s) Equals(s.Id, aId)).Max(Function(s) s.Version) + 1
            Return Store(lSpecification)
        End Function

        Public Function Copy(aId As Decimal?, aVersion As Decimal?, aCreationObject As CreateSpecificationDTO) As SpecificationFullDTO
            Dim lSpecification = Read(aId, aVersion)
            lSpecification.Id = Nothing : lSpecification.Version = 1 : lSpecification.SourceSpecification = aId : lSpecification.SourceVersion = aVersion
            If Not String.IsNullOrEmpty(aCreationObject?.Description) Then lSpecification.Description = aCreationObject.Description
            Return Store(lSpecification)
        End Function

        Public Function GetUniqueId(aId As Decimal?, aVersion As Decimal?) As Decimal?
            Return Read(aId, aVersion).UNIQUE_ID
        End Function

        ' A new version may be made while the latest version has left the first status.
        Public Function IsCreateNewVersionAllowed(aId As Decimal?) As Boolean
            Dim lLatest = All().Where(Function(s) Equals(s.Id, aId)).OrderBy(Function(s) s.Version).LastOrDefault()
            Dim lFirstStatus = Uow.Table(Of BaseStatusDTO)().All().Select(Function(s) s.Id).DefaultIfEmpty(Nothing).Min()
            Return lLatest IsNot Nothing AndAlso Not Equals(lLatest.Status, lFirstStatus)
        End Function

        ' An info field with a calculation gets the value of its expression, where [id] stands for the value of info field id.
        Public Sub EvaluateInfoFieldCalculations(aId As Decimal?, aVersion As Decimal?)
            Dim lFields = Uow.EditSpecification(aId, aVersion).InfoCards.SelectMany(Function(c) c.InfoFields).ToList()
            For Each lField In lFields.Where(Function(f) Not String.IsNullOrEmpty(f.Calculation))
                Dim lExpression = System.Text.RegularExpressions.Regex.Replace(lField.Calculation, "\[(\d+)\]", Function(m) If(lFields.FirstOrDefault(Function(f) DataStore.KeyText(f.Id) = m.Groups(1).Value)?.InfoFieldValue, "0"))
                lField.InfoFieldValue = Convert.ToString(New Data.DataTable().Compute(lExpression, Nothing), Globalization.CultureInfo.InvariantCulture)
            Next
        End Sub

        Public Sub Update(aSpecification As SpecificationFullDTO, aOriginal As SpecificationFullDTO)
            Dim lSpecification = Uow.EditSpecification(aSpecification.Id, aSpecification.Version)
            Samples.SetDiffering(Of SpecificationFullDTO)(lSpecification, aSpecification, aOriginal, Function(a, b) Not Samples.Same(a, b), "Version", "UNIQUE_ID")
        End Sub

        Public Sub ChangeFrame(aId As Decimal?, aVersion As Decimal?, aFrame As Decimal?, aFrameVersion As Decimal?, aContext As Decimal?)
            Dim lSpecification = Uow.EditSpecification(aId, aVersion)
            lSpecification.Frame = aFrame : lSpecification.FrameVersion = aFrameVersion
        End Sub

        ' Each specification moves to the highest version of its frame that a specification uses.
        Public Sub MultipleFrameRefresh(aSpecifications As List(Of SpecificationKeysDTO))
            For Each lKey In aSpecifications
                Dim lSpecification = Uow.EditSpecification(lKey.Id, lKey.Version)
                lSpecification.FrameVersion = All().Where(Function(s) Equals(s.Frame, lSpecification.Frame)).Select(Function(s) s.FrameVersion).Concat({lSpecification.FrameVersion}).Max()
            Next
        End Sub

        Public Function MultipleCreateNewVersion(aSpecifications As List(Of SpecificationKeysDTO)) As MultipleCreateNewVersionResult
            Dim lResult As New MultipleCreateNewVersionResult
            For Each lKey In aSpecifications
                If IsCreateNewVersionAllowed(lKey.Id) Then
                    Dim lNew = CreateNewVersion(lKey.Id, lKey.Version)
                    lResult.Created.Add(New SpecificationKeysDTO With {.Id = lNew.Id, .Version = lNew.Version})
                Else
                    lResult.Refused.Add(lKey)
                End If
            Next
            Return lResult
        End Function

        Public Function DeleteSpecifications(aSpecifications As List(Of SpecificationKeysDTO)) As List(Of DeleteSpecificationResult)
            Return aSpecifications.Select(Function(k)
                                              Dim lSpecification = Find(k.Id, k.Version)
                                              If lSpecification IsNot Nothing Then Delete(lSpecification)
                                              Return New DeleteSpecificationResult With {.Id = k.Id, .Version = k.Version, .Deleted = lSpecification IsNot Nothing, .Message = If(lSpecification Is Nothing, $"Specification {k.Id} version {k.Version} does not exist.", Nothing)}
                                          End Function).ToList()
        End Function

        Public Function GetParameterValuesFromSpec(aMaterials As List(Of SpecificationKeysDTO), aItems As List(Of String)) As IQueryable(Of ParameterPPSGSpecificationDTO)
            Return Uow.Table(Of ParameterPPSGSpecificationDTO)().All().Where(Function(p) aMaterials.Any(Function(m) Equals(m.Id, p.Specification) AndAlso Equals(m.Version, p.SpecificationVersion)) AndAlso aItems.Contains(p.Item)).AsQueryable()
        End Function

        ' Per specification, its attributes whose id is an item; aWithEmpty keeps specifications without any.
        Public Function GetAttributeValuesFromSpecs(aMaterials As List(Of SpecificationKeysDTO), aItems As List(Of String), aWithEmpty As Boolean) As IQueryable(Of Object)
            Return aMaterials.Select(Function(m) Read(m.Id, m.Version)).Select(Function(s) New With {.Specification = s.Id, .Version = s.Version, .Attributes = s.Attributes.Where(Function(a) aItems.Contains(DataStore.KeyText(a.Id))).ToList()}).
                Where(Function(r) aWithEmpty OrElse r.Attributes.Any()).Cast(Of Object).AsQueryable()
        End Function

        Public Function CompareSpecificationProperties(aOriginalId As Decimal?, aOriginalVersion As Decimal?, aComparedId As Decimal?, aComparedVersion As Decimal?) As List(Of Difference)
            Dim lCompare As New CompareLogic(New ComparisonConfig With {.MaxDifferences = Integer.MaxValue})
            Return lCompare.Compare(GetHeader(aOriginalId, aOriginalVersion), GetHeader(aComparedId, aComparedVersion)).Differences
        End Function

        Public Function CompareSpecificationInfoFields(aOriginalId As Decimal?, aOriginalVersion As Decimal?, aComparedId As Decimal?, aComparedVersion As Decimal?, aOriginalNode As Decimal?, aComparedNode As Decimal?) As List(Of SpecificationInfoFieldCompare)
            Dim lOriginal = GetSpecificationInfoFieldsLazy(aOriginalId, aOriginalVersion, aOriginalNode).ToList()
            Dim lCompared = GetSpecificationInfoFieldsLazy(aComparedId, aComparedVersion, aComparedNode).ToList()
            Return lOriginal.Select(Function(f) f.Id).Union(lCompared.Select(Function(f) f.Id)).Select(Function(i)
                                                                                                         Dim lLeft = lOriginal.FirstOrDefault(Function(f) Equals(f.Id, i))?.InfoFieldValue
                                                                                                         Dim lRight = lCompared.FirstOrDefault(Function(f) Equals(f.Id, i))?.InfoFieldValue
                                                                                                         Return New SpecificationInfoFieldCompare With {.InfoField = i, .OriginalValue = lLeft, .ComparedValue = lRight, .IsEqual = lLeft = lRight}
                                                                                                     End Function).ToList()
        End Function

        Public Function GetAssignedSpecifications(aId As Decimal?, aVersion As Decimal?) As List(Of AssignedSpecificationDTO)
            Return Read(aId, aVersion).AssignedObjects.Where(Function(o) o.TypeName.StartsWith("Specification")).Select(Function(o) New AssignedSpecificationDTO With {.Id = o.Id, .Version = o.Version, .Description = o.Description}).ToList()
        End Function

        ' The specifications assigned to the latest version of a specification, for a grid row.
        Public Function GetChildSpecifications(aId As Decimal?, aLayoutFields As List(Of String)) As IQueryable(Of SpecificationFullDTO)
            Dim lParent = All().Where(Function(s) Equals(s.Id, aId)).OrderBy(Function(s) s.Version).LastOrDefault()
            If lParent Is Nothing Then Throw New BusinessException($"Specification {aId} does not exist.")
            Return GetAssignedSpecifications(lParent.Id, lParent.Version).Select(Function(a) Read(a.Id, If(a.Version, All().Where(Function(s) Equals(s.Id, a.Id)).Max(Function(s) s.Version)))).AsQueryable()
        End Function

        Public Function AssignObjectToSpecification(aId As Decimal?, aVersion As Decimal?, aObjects As List(Of GenericDTOKeys)) As AssignObjectToSpecificationResponseDTO
            Dim lSpecification = Uow.EditSpecification(aId, aVersion)
            lSpecification.AssignedObjects.AddRange(aObjects.Where(Function(o) Not lSpecification.AssignedObjects.Any(Function(a) a.TypeName = o.TypeName AndAlso Equals(a.Id, o.Id) AndAlso Equals(a.Version, o.Version))))
            Return New AssignObjectToSpecificationResponseDTO With {.Specification = aId, .Version = aVersion, .AssignedObjects = lSpecification.AssignedObjects}
        End Function

        ' A phantom assignment follows the latest version of the object: it is kept without a version.
        Public Function AssignPhantomObjectToSpecification(aId As Decimal?, aVersion As Decimal?, aObjects As List(Of GenericDTOKeys)) As AssignObjectToSpecificationResponseDTO
            aObjects.ForEach(Sub(o) o.Version = Nothing)
            Return AssignObjectToSpecification(aId, aVersion, aObjects)
        End Function

        Public Sub RemoveAssignedSpec(aParentId As Decimal?, aParentVersion As Decimal?, aChildId As Decimal?, aChildVersion As Decimal?, aDescription As String)
            Uow.EditSpecification(aParentId, aParentVersion).AssignedObjects.RemoveAll(Function(o) Equals(o.Id, aChildId) AndAlso Equals(o.Version, aChildVersion) AndAlso (aDescription Is Nothing OrElse o.Description = aDescription))
        End Sub

        Public Function GetComponentHeaders(aFilter As String, aTake As Integer, aSkip As Integer) As ComponentsHeaderDTO
            Dim lRows = Uow.Table(Of ComponentFullDTO)().All().Where(Function(c) If(c.Description, "").IndexOf(If(aFilter, ""), StringComparison.OrdinalIgnoreCase) >= 0).ToList()
            Return New ComponentsHeaderDTO With {.Count = lRows.Count, .Components = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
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

        Public Function GetLazy(aId As Decimal?, aVersion As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return Uow.Interspec.Specification.GetSpecificationInfoCardsLazy(aId, aVersion)
        End Function

        Public Function GetLazy(aId As Decimal?, aVersion As Decimal?, aInfoCardNodeNumber As Decimal?) As IQueryable(Of InfoFieldFullDTO)
            Return Uow.Interspec.Specification.GetSpecificationInfoFieldsLazy(aId, aVersion, aInfoCardNodeNumber)
        End Function

        Public Sub UpdateInfoFields(aFields As List(Of InfoFieldFullDTO), aOriginal As List(Of InfoFieldFullDTO))
            For Each lField In If(aFields, New List(Of InfoFieldFullDTO)).Where(Function(f) InfoCardList.IsChanged(f, aOriginal))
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
