' Stand-in for the LIMS business layer's glossary synchronisation: copies stored objects (by DTO type name and key) from a source database's store into a target database's store.
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces
Imports RnD.Common.Exceptions
Imports RnD.Common.TimeZone
Imports RnD.BusinessLayer.Interfaces.GlossarySync

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class SyncObjectDTO : Inherits BaseDTO
        Public Property ObjectType As String
        Public Property Id As Decimal?
        Public Property Version As Decimal?
    End Class

    Public Class SyncObjectFromWorkspaceDTO : Inherits SyncObjectDTO
    End Class

    Public Class SyncObjectFromWorkspaceResponseDTO : Inherits SyncObjectDTO
        Public Property SynchronizationNeeded As Boolean
    End Class

    Public Class GlossaryTargetDatabase
        Public Property Id As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.GlossarySync
    Public Interface IGlossarySynchronizer
        Sub SynchronizeOnline(aObjects As List(Of SyncObjectDTO), aSourceDatabase As String, aTargetDatabase As String, aTargetUser As String, aTimeZoneId As TimeZoneId, aSourceUser As String, aBrowserGuid As Guid, aOnSynchronized As Action(Of SyncObjectDTO))
    End Interface

    Public Interface IGlossarySynchronizerForWorkspace
        Function CheckSynchronisationStatus(aObjects As List(Of SyncObjectFromWorkspaceDTO), aSourceDatabase As String, aTargetDatabase As String, aTargetUser As String) As List(Of SyncObjectFromWorkspaceResponseDTO)
        Sub SynchronizeWorkspaceObjects(aObjects As List(Of SyncObjectFromWorkspaceDTO), aWorkspaceId As Decimal, aSourceDatabase As String, aTargetDatabase As String, aTargetUser As String, aSourceUser As String, aBrowserGuid As Guid)
    End Interface
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property GlossarySynchronizer As GlossarySynchronizer
        ReadOnly Property GlossarySynchronizerForWorkspace As GlossarySynchronizer
        ReadOnly Property GlossarySynchronizerSettings As GlossarySynchronizer
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property GlossarySynchronizer As GlossarySynchronizer Implements Interfaces.Factory.IBusinessObjectFactory.GlossarySynchronizer, Interfaces.Factory.IBusinessObjectFactory.GlossarySynchronizerForWorkspace, Interfaces.Factory.IBusinessObjectFactory.GlossarySynchronizerSettings
            Get
                Return New GlossarySynchronizer(Me)
            End Get
        End Property
    End Class

    Partial Public Class LicenseService
        Public ReadOnly Property Licenses As LicenseFlags
            Get
                Return New LicenseFlags(mUow)
            End Get
        End Property
    End Class

    ' Each licence is on when the database lists a licence of that description.
    Public Class LicenseFlags
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public ReadOnly Property RnDSuiteGSM As Boolean
            Get
                Return mUow.License.GetLicenses().Any(Function(l) l.Description = "RnDSuiteGSM")
            End Get
        End Property
    End Class

    Public Class GlossarySynchronizer
        Implements IGlossarySynchronizer, IGlossarySynchronizerForWorkspace
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub

        Public Function GetTargetDatabases(aSourceDatabase As String) As List(Of String)
            Return DataStore.For(aSourceDatabase).Table(Of GlossaryTargetDatabase)().Select(Function(d) d.Id).ToList()
        End Function

        ' The stored rows of the object's type with its id (and version, when given).
        Private Shared Function Rows(aStore As DataStore, aObject As SyncObjectDTO) As IList
            Dim lType = GetType(DataStore).Assembly.GetTypes().FirstOrDefault(Function(t) t.Name = aObject.ObjectType)
            If lType Is Nothing Then Throw New BusinessException($"Unknown object type {aObject.ObjectType}.")
            Return DirectCast(GetType(DataStore).GetMethod("Table").MakeGenericMethod(lType).Invoke(aStore, Nothing), IList)
        End Function

        Private Shared Function Matches(aRow As Object, aObject As SyncObjectDTO) As Boolean
            Dim lKey = DataStore.KeyOf(aRow)
            Return DataStore.KeyText(lKey(0)) = DataStore.KeyText(aObject.Id) AndAlso (aObject.Version Is Nothing OrElse lKey.Length < 2 OrElse DataStore.KeyText(lKey(1)) = DataStore.KeyText(aObject.Version))
        End Function

        Private Shared Function Find(aDatabase As String, aObject As SyncObjectDTO) As List(Of Object)
            Dim lStore = DataStore.For(aDatabase)
            SyncLock lStore.SyncRoot
                Return Rows(lStore, aObject).Cast(Of Object)().Where(Function(r) Matches(r, aObject)).ToList()
            End SyncLock
        End Function

        Private Shared Sub Copy(aObject As SyncObjectDTO, aSourceDatabase As String, aTargetDatabase As String)
            Dim lSource = Find(aSourceDatabase, aObject)
            If lSource.Count = 0 Then Throw New BusinessException($"{aObject.ObjectType} {aObject.Id} does not exist in {aSourceDatabase}.")
            Dim lTarget = DataStore.For(aTargetDatabase)
            SyncLock lTarget.SyncRoot
                Dim lRows = Rows(lTarget, aObject)
                For Each lRow In lSource
                    For Each lOld In lRows.Cast(Of Object)().Where(Function(r) DataStore.SameKey(r, lRow)).ToList()
                        lRows.Remove(lOld)
                    Next
                    lRows.Add(JsonConvert.DeserializeObject(JsonConvert.SerializeObject(lRow), lRow.GetType()))
                Next
            End SyncLock
        End Sub

        Public Sub SynchronizeOnline(aObjects As List(Of SyncObjectDTO), aSourceDatabase As String, aTargetDatabase As String, aTargetUser As String, aTimeZoneId As TimeZoneId, aSourceUser As String, aBrowserGuid As Guid, aOnSynchronized As Action(Of SyncObjectDTO)) Implements IGlossarySynchronizer.SynchronizeOnline
            For Each lObject In aObjects
                Copy(lObject, aSourceDatabase, aTargetDatabase)
                aOnSynchronized?.Invoke(lObject)
            Next
        End Sub

        ' An object needs synchronising when the target holds no copy of it or another one.
        Public Function CheckSynchronisationStatus(aObjects As List(Of SyncObjectFromWorkspaceDTO), aSourceDatabase As String, aTargetDatabase As String, aTargetUser As String) As List(Of SyncObjectFromWorkspaceResponseDTO) Implements IGlossarySynchronizerForWorkspace.CheckSynchronisationStatus
            Return aObjects.Select(Function(o) New SyncObjectFromWorkspaceResponseDTO With {.ObjectType = o.ObjectType, .Id = o.Id, .Version = o.Version,
                .SynchronizationNeeded = JsonConvert.SerializeObject(Find(aSourceDatabase, o)) <> JsonConvert.SerializeObject(Find(aTargetDatabase, o))}).ToList()
        End Function

        Public Sub SynchronizeWorkspaceObjects(aObjects As List(Of SyncObjectFromWorkspaceDTO), aWorkspaceId As Decimal, aSourceDatabase As String, aTargetDatabase As String, aTargetUser As String, aSourceUser As String, aBrowserGuid As Guid) Implements IGlossarySynchronizerForWorkspace.SynchronizeWorkspaceObjects
            For Each lObject In aObjects
                Dim lOutside = Find(aSourceDatabase, lObject).FirstOrDefault(Function(r) DataStore.KeyText(r.GetType().GetProperty("Workspace")?.GetValue(r)) <> DataStore.KeyText(aWorkspaceId))
                If lOutside IsNot Nothing Then Throw New BusinessException($"{lObject.ObjectType} {lObject.Id} is not in workspace {aWorkspaceId}.")
            Next
            aObjects.ForEach(Sub(o) Copy(o, aSourceDatabase, aTargetDatabase))
        End Sub
    End Class
End Namespace
