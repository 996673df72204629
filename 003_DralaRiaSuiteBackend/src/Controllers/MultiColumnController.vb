' Filtered value lists and their metadata for multi-column pickers, all taken by POST with a
' MultiColumnHelperDTO body. The four actions form two pairs. The plain pair asks the factory's
' MultiColumn object, while the "Existing" pair asks TaskKeys for the same kind of result. All
' four report failures under the shared "GetFilteredMultiColumn" message key.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports RnD.Common.Utilities
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model

Namespace Global.RnDSuiteBackend.Controllers
    Public Class MultiColumnController
        Inherits BaseController

        <HttpPost>
        <ActionExceptionMessage("GetFilteredMultiColumn")>
        Public Function GetFilteredMultiColumnValueList(<FromBody> apostData As MultiColumnHelperDTO) As MultiColumnValueListDTO
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.MultiColumn.GetFilteredValueList(apostData)
        End Function
        <HttpPost>
        <ActionExceptionMessage("GetFilteredMultiColumn")>
        Public Function GetFilteredMultiColumnExistingValueList(<FromBody> apostData As MultiColumnHelperDTO) As MultiColumnValueListDTO
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' Same input and output shape as the plain list, but answered by TaskKeys instead of
            ' MultiColumn.
            Return boe.TaskKeys.GetFilteredValueList(apostData)
        End Function


        <HttpPost>
        <ActionExceptionMessage("GetFilteredMultiColumn")>
        Public Function GetFilteredMultiColumnMetadata(<FromBody> aPostData As MultiColumnHelperDTO) As MultiColumnValueListDTO
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.MultiColumn.GetFilteredValueListMetadata(aPostData)
        End Function

        <HttpPost>
        <ActionExceptionMessage("GetFilteredMultiColumn")>
        Public Function GetFilteredMultiColumnExistingMetadata(<FromBody> aPostData As MultiColumnHelperDTO) As MultiColumnValueListDTO
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' Only columnType and columnID are read from the body here; other fields in the posted
            ' DTO have no effect on this result.
            Return boe.TaskKeys.GetFilteredValueListMetadata(aPostData.columnType, aPostData.columnID)
        End Function
    End Class
End Namespace
