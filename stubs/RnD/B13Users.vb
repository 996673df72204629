' Stand-in for the LIMS business layer's users, user profiles and the Windows accounts users are created from (a WindowsAccountDTO row without Domain is a local machine account).
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces
Imports System.Web.Http.OData.Query

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class UserProfileHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
    End Class

    Public Class UserProfileFullDTO : Inherits UserProfileHeaderDTO
    End Class

    Public Class UserHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Name As String
        Public Property Description As String
        Public Property Contact As Decimal?
        Public Property ContactName As String
    End Class

    Public Class UserUserProfileDTO
        Public Property UserProfile As Decimal
        Public Property UserProfileVersion As Decimal
    End Class

    Public Class UserFullDTO : Inherits UserHeaderDTO
        Public Property UserProfiles As New List(Of UserUserProfileDTO)
    End Class

    Public Class UserProfilesAndUsersInfo
        Public Property UserProfiles As List(Of UserProfileHeaderDTO)
        Public Property Users As List(Of UserHeaderDTO)
    End Class

    Public Class WindowsAccountDTO : Inherits ContactFullDTO
        Public Property Domain As String
        Public Property AccountName As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property UserProfile As UserProfileService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property UserProfile As UserProfileService Implements Interfaces.Factory.IBusinessObjectFactory.UserProfile
            Get
                Return New UserProfileService(Me)
            End Get
        End Property
    End Class

    Public Class UserProfileService
        Inherits VersionedTable(Of UserProfileFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetAllUserProfiles(aOqo As ODataQueryOptions(Of UserProfileHeaderDTO)) As IQueryable(Of UserProfileHeaderDTO)
            Return CType(aOqo.ApplyTo(All().Cast(Of UserProfileHeaderDTO)().AsQueryable()), IQueryable(Of UserProfileHeaderDTO))
        End Function
        Public Function GetFilteredUsers(aFilter As String, aSkip As Integer, aTake As Integer) As IEnumerable(Of UserProfileHeaderDTO)
            Return All().Where(Function(p) String.IsNullOrEmpty(aFilter) OrElse If(p.Description, "").IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0).OrderBy(Function(p) p.Description).Skip(aSkip).Take(aTake)
        End Function
        Public Function CreateUserProfile() As UserProfileFullDTO
            Return New UserProfileFullDTO With {.Version = 1D}
        End Function
        Public Sub SubmitUserProfile(aUserProfile As UserProfileFullDTO, aOriginal As UserProfileFullDTO)
            Save(aUserProfile)
        End Sub
    End Class

    Partial Public Class SessionUser
        Private ReadOnly Property Users As Table(Of UserFullDTO)
            Get
                Return mUow.Table(Of UserFullDTO)()
            End Get
        End Property
        Private ReadOnly Property Accounts As IEnumerable(Of WindowsAccountDTO)
            Get
                Return mUow.Table(Of WindowsAccountDTO)().All()
            End Get
        End Property

        Private Function Header(aUser As UserFullDTO) As UserHeaderDTO
            Return New UserHeaderDTO With {.Id = aUser.Id, .Name = aUser.Name, .Description = aUser.Description, .Contact = aUser.Contact, .ContactName = mUow.Contact.Find(aUser.Contact)?.Name}
        End Function

        Public Function CreateNewUser() As UserFullDTO
            Return New UserFullDTO
        End Function
        Public Function GetUsersWithContactInformation() As IQueryable(Of UserHeaderDTO)
            Return Users.All().Select(AddressOf Header).AsQueryable()
        End Function
        Public Function GetFull(aId As Decimal) As UserFullDTO
            Return Users.Find(aId)
        End Function
        Public Function GetUserProfiles(aUserId As Decimal) As IQueryable(Of UserProfileHeaderDTO)
            Return If(GetFull(aUserId)?.UserProfiles, New List(Of UserUserProfileDTO)).Select(Function(l) mUow.UserProfile.Find(l.UserProfile, l.UserProfileVersion)).Where(Function(p) p IsNot Nothing).Cast(Of UserProfileHeaderDTO)().AsQueryable()
        End Function
        Public Function GetUsers(aUserProfile As Decimal, aUserProfileVersion As Decimal) As IEnumerable(Of UserFullDTO)
            Return Users.All().Where(Function(u) u.UserProfiles.Any(Function(l) l.UserProfile = aUserProfile AndAlso l.UserProfileVersion = aUserProfileVersion)).ToList()
        End Function
        Public Function GetUserProfilesAndUsers() As UserProfilesAndUsersInfo
            Return New UserProfilesAndUsersInfo With {.UserProfiles = mUow.UserProfile.All().Cast(Of UserProfileHeaderDTO)().ToList(), .Users = GetUsersWithContactInformation().ToList()}
        End Function
        Public Sub SubmitUser(aUser As UserFullDTO, aOriginal As UserFullDTO)
            Users.Save(aUser)
        End Sub

        Public Function GetAllDomainsFromCurrentForest() As IQueryable(Of String)
            Return Accounts.Where(Function(a) Not String.IsNullOrEmpty(a.Domain)).Select(Function(a) a.Domain).Distinct().AsQueryable()
        End Function
        Public Function GetAllUsersFromDomain(aDomain As String, aFilter As String, aSkip As Integer, aTake As Integer) As IQueryable(Of ContactFullDTO)
            Return Accounts.Where(Function(a) String.Equals(a.Domain, aDomain, StringComparison.OrdinalIgnoreCase) AndAlso (String.IsNullOrEmpty(aFilter) OrElse (a.AccountName & " " & a.Name).IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0)).
                OrderBy(Function(a) a.AccountName).Skip(aSkip).Take(aTake).Cast(Of ContactFullDTO)().AsQueryable()
        End Function
        Public Function GetActiveDirectoryUserDetails(aDomainName As String, aAccountName As String) As ContactFullDTO
            Return Accounts.FirstOrDefault(Function(a) String.Equals(a.Domain, aDomainName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(a.AccountName, aAccountName, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function GetAllUsersLocalMachine() As IQueryable(Of ContactFullDTO)
            Return Accounts.Where(Function(a) String.IsNullOrEmpty(a.Domain)).Cast(Of ContactFullDTO)().AsQueryable()
        End Function
    End Class
End Namespace
