' Exposes Web API actions for reading, versioning and updating info profiles. Each action opens a
' unit of work through the base controller's CreateUnitOfWork and hands the call to its
' InfoProfile service. The read actions and CreateNewVersion log any failure and turn it into a
' 500 response that carries the exception message. Submit instead maps business and
' reflection-wrapped errors to 400 and rethrows the rest. GetHeaders narrows its query by an info
' field type that GetInfoFieldType reads from the query string.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports RnD.Common.Enums
Imports System.Web.Http
Imports System.Net.Http
Imports System.Web.Http.OData.Query
Imports System.Net
Imports RnD.Common.Serialization
Imports RnD.Common.Exceptions
Imports System.Reflection
Imports Microsoft.Web.Http.Data

Namespace Global.RnDSuiteBackend.Controllers
    Public Class InfoProfileController
        Inherits Controllers.BaseController

        ''' <summary>
        ''' Name of the query-string key that GetInfoFieldType looks for; the client must send the
        ''' leading dollar sign as part of the key.
        ''' </summary>
        Private Const INFO_FIELD_TYPE As String = "$infoFieldType"
        ''' <summary>
        ''' The members take the default values 0, 1 and 2, which GetDependencies returns to the
        ''' client widened to Decimal.
        ''' </summary>
        Private Enum InfoProfileDependencyType
            NoDependency
            AssignedToSampleType
            AssignedToWorksheetType
        End Enum

        ''' <summary>
        ''' The local starts as Nothing and is returned only after the service call succeeds,
        ''' because any exception leaves through the 500 response instead.
        ''' </summary>
        Function GetFull(id As Decimal, version As Decimal) As InfoProfileFullDTO
            Dim infoProfile As InfoProfileFullDTO = Nothing
            Try

                Dim service = CreateUnitOfWork(EventManagerType.Throw)

                infoProfile = service.InfoProfile.GetFull(id, version)

            Catch ex As Exception
                Log.Error("Get InfoProfileFull has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

            Return infoProfile
        End Function

        Public Function GetHeaders(aOqo As ODataQueryOptions(Of InfoProfileFullDTO)) As List(Of InfoProfileFullDTO)
            Try
                Dim infoFieldType = GetInfoFieldType()
                ' When attributes are needed, the OData options are applied here to the queryable
                ' from the service and the result is cast back. Otherwise the options go into the
                ' service's own GetAllHeaders. In both branches a missing $infoFieldType arrives
                ' as 0.
                If AreAttributesNeeded() Then
                    Return DirectCast(aOqo.ApplyTo(CreateUnitOfWork(EventManagerType.Throw).InfoProfile.GetAllHeadersAttributes(infoFieldType)), IQueryable(Of InfoProfileFullDTO)).ToList

                Else
                    Return CreateUnitOfWork(EventManagerType.Throw).InfoProfile.GetAllHeaders(aOqo, infoFieldType).ToList
                End If

            Catch ex As Exception
                Log.Error("GetInfoProfileHeaders has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        Public Function GetEtIpHeaders(aOqo As ODataQueryOptions(Of InfoProfileFullDTO)) As List(Of InfoProfileFullDTO)
            Try
                Return CreateUnitOfWork(EventManagerType.Throw).InfoProfile.GetEtIpHeaders(aOqo).ToList
            Catch ex As Exception
                Log.Error("GetInfoProfileHeaders has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        <HttpGet()>
        Function CreateNewVersion(id As Decimal, version As Decimal) As InfoProfileFullDTO
            Try
                Dim service = CreateUnitOfWork()
                Dim newInfoProfileVersion = service.InfoProfile.CreateNewVersion(id, version)  ' just preparing the business layer, no data in transaction yet 
                service.SaveChanges()  ' changes of an object are in transaction, because new object is now created in transaction 
                Return newInfoProfileVersion
            Catch ex As Exception
                Log.Error("CreateNewVersion has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        Function GetEditableVersion(id As Decimal?) As InfoProfileFullDTO
            Try
                Return CreateUnitOfWork(EventManagerType.Throw).InfoProfile.GetEditableVersion(id)
            Catch ex As Exception
                Log.Error($"GetEditableVersion failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        Public Function GetEmpty() As InfoProfileFullDTO
            Try
                Return CreateUnitOfWork(EventManagerType.Throw).InfoProfile.CreateInfoProfile()
            Catch ex As Exception
                Log.Error("GetEmpty has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Sample types are checked before worksheet types, so a profile assigned to both reports
        ''' AssignedToSampleType (1), and one assigned to neither gives 0. There is no try block, so
        ''' a service exception is not logged or mapped to a 500 here.
        ''' </summary>
        Public Function GetDependencies(id As Decimal?) As Decimal
            If (CreateUnitOfWork(EventManagerType.Throw).SampleType.HasInfoProfileAssigned(id)) Then
                Return InfoProfileDependencyType.AssignedToSampleType
            End If

            If (CreateUnitOfWork(EventManagerType.Throw).WorksheetType.HasInfoProfileAssigned(id)) Then
                Return InfoProfileDependencyType.AssignedToWorksheetType
            End If

            Return InfoProfileDependencyType.NoDependency
        End Function

        <HttpPost()>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            Try
                ' The entries are materialized once so the loop can update them in place and the
                ' same list goes back in the response.
                Dim changeSets = aChangeSet.ToList()
                For Each changeSet As ChangeSetEntry In changeSets
                    Dim infoProfile As InfoProfileFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of InfoProfileFullDTO)(changeSet.Entity.ToString(), JsonSerializerSettings.Settings)
                    ' The original snapshot uses the settings variant named without validation, so
                    ' only the incoming entity goes through the regular serializer settings.
                    Dim originalInfoProfile As InfoProfileFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of InfoProfileFullDTO)(changeSet.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                    ' Each entry gets its own unit of work and SaveChanges, so entries saved
                    ' before a later one fails stay saved even though the request ends in an
                    ' error.
                    Using service = CreateUnitOfWork()
                        service.InfoProfile.UpdateInfoProfile(infoProfile, originalInfoProfile)
                        service.SaveChanges()
                        ' The entry is sent back with the processed profile as its entity and no
                        ' original.
                        changeSet.Entity = infoProfile
                        changeSet.OriginalEntity = Nothing
                    End Using
                Next
                Return Request.CreateResponse(HttpStatusCode.OK, changeSets.ToArray())
            Catch exp As BusinessException
                Log.Error($"InfoProfile update failed!", exp)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, exp.Message))
            Catch ex As TargetInvocationException
                Log.Error($"InfoProfile update failed!", ex.InnerException)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, ex.InnerException.Message))
            Catch ex As Exception
                Log.Error($"InfoProfile update failed!", ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Returns 0 when the key is absent, since Nothing converts to the Decimal default; for
        ''' example, ?$infoFieldType=3 yields 3. A repeated query key makes ToDictionary throw and a
        ''' non-numeric value makes CDec throw, and GetHeaders turns either into a 500.
        ''' </summary>
        Private Function GetInfoFieldType() As Decimal
            Dim queryParams As IEnumerable(Of KeyValuePair(Of String, String)) = Request.GetQueryNameValuePairs()
            Dim queryParamsDictionary As Dictionary(Of String, String) = queryParams.ToDictionary(Function(x) x.Key, Function(x) x.Value)
            If (queryParamsDictionary.ContainsKey(INFO_FIELD_TYPE)) Then
                Return CDec(queryParamsDictionary.Item(INFO_FIELD_TYPE))
            Else
                Return Nothing
            End If
        End Function
    End Class

End Namespace
