' Stand-in for the Interspec frame service of the business layer: versioned frames per context (owner), with their attributes.
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Public Class FrameHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Context As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Public Class FrameFullDTO : Inherits FrameHeaderDTO
        Public Property Attributes As New List(Of AttributeDTO)
    End Class

    Public Class FrameSelectionDTO : Inherits BaseDTO
        Public Property ShortDescription As String
        Public Property Contexts As List(Of Decimal?)
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class InterspecServices
        Public ReadOnly Property Frame As FrameService
            Get
                Return New FrameService(mUow)
            End Get
        End Property
    End Class

    ' A frame's Id is unique over all contexts; the same frame (ShortDescription) in another context has another Id.
    Public Class FrameService
        Inherits Table(Of FrameFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Private Shared Function Copy(aFrame As FrameFullDTO) As FrameFullDTO
            Return JsonConvert.DeserializeObject(Of FrameFullDTO)(JsonConvert.SerializeObject(aFrame))
        End Function
        Private Shared Function Header(aFrame As FrameFullDTO) As FrameHeaderDTO
            Return New FrameHeaderDTO With {.Id = aFrame.Id, .Version = aFrame.Version, .Context = aFrame.Context, .ShortDescription = aFrame.ShortDescription, .Description = aFrame.Description, .Active = aFrame.Active}
        End Function
        Private Function InContext(aContext As Decimal) As IEnumerable(Of FrameFullDTO)
            Return All().Where(Function(f) Equals(f.Context, aContext))
        End Function
        Public Function GetFrameHeaderAttribute() As IEnumerable(Of FrameFullDTO)
            Return All()
        End Function
        Public Function GetFrameHeader() As IEnumerable(Of FrameFullDTO)
            Return All().Select(AddressOf Copy).Select(Function(f)
                                                           f.Attributes.Clear()
                                                           Return f
                                                       End Function)
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aLayoutFields As List(Of String), aIncludeCount As Boolean) As ODataWrapper(Of FrameHeaderDTO)
            Dim lPage = GetHeaders(aFilters, aOrderBy, aSkip, aTake)
            Return New ODataWrapper(Of FrameHeaderDTO) With {.Count = lPage.Count, .Value = lPage.Value.Select(AddressOf Header).ToList()}
        End Function
        Public Function GetFull(aId As Decimal, aVersion As Decimal, aContext As Decimal) As FrameFullDTO
            Return InContext(aContext).FirstOrDefault(Function(f) DataStore.SameKey(f, New FrameFullDTO With {.Id = aId, .Version = aVersion}))
        End Function
        Public Function GetFrameInfo(aFrameValue As String) As FrameHeaderDTO
            Return All().Where(Function(f) f.ShortDescription = aFrameValue AndAlso f.Active).OrderBy(Function(f) f.Context).ThenByDescending(Function(f) f.Version).Select(AddressOf Header).FirstOrDefault()
        End Function
        Public Function GetFrameContexts(aFrameValue As String) As FrameSelectionDTO
            Return New FrameSelectionDTO With {.ShortDescription = aFrameValue, .Contexts = All().Where(Function(f) f.ShortDescription = aFrameValue).Select(Function(f) f.Context).Distinct().OrderBy(Function(c) c).ToList()}
        End Function
        Public Function CreateFrame() As FrameFullDTO
            Return New FrameFullDTO With {.Version = 1}
        End Function
        Public Function CreateNewVersion(aId As Decimal?, aVersion As Decimal?, aContext As Decimal) As FrameFullDTO
            Dim lCopy = Copy(GetFull(aId.Value, aVersion.Value, aContext))
            lCopy.Version = InContext(aContext).Where(Function(f) f.Id = aId).Max(Function(f) f.Version) + 1
            lCopy.Active = False
            Return Save(lCopy)
        End Function
        Public Function GetEditableVersion(aId As Decimal?, aContext As Decimal) As FrameFullDTO
            Return InContext(aContext).Where(Function(f) f.Id = aId AndAlso Not f.Active).OrderByDescending(Function(f) f.Version).FirstOrDefault()
        End Function
        Public Sub UpdateFrame(aFrame As FrameFullDTO, aOriginal As FrameFullDTO)
            Save(aFrame)
        End Sub
    End Class
End Namespace
