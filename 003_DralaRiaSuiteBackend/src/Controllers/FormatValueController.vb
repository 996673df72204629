' Web API endpoints for value formatting: each action opens its own unit of work with
' EventManagerType.None and hands the request straight to the ValueFormatter or
' SystemConfiguration business objects, returning their result unchanged. No state is kept between
' calls, so the actions can be called in any order.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Web.Http.Description
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Model
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
	Public Class FormatValueController
		Inherits BaseController

		<HttpPost>
		<ActionExceptionMessage("FormatValue")>
		Public Function FormatValue(<FromBody()> aFormatDTO As FormatValueDTO) As FormattedValueDTO
			Dim lUoW As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
			' The POST body supplies both a decimal and a string form of the value, together with
			' the format to apply; all three go to FormatResult as they are.
			Return lUoW.ValueFormatter.FormatResult(aFormatDTO.DecimalValue, aFormatDTO.StringValue, aFormatDTO.Format)
		End Function

		<HttpGet>
		<ActionExceptionMessage("GetLookUpValuesID")>
		Public Function GetLookUpValues(id As String) As IEnumerable(Of LookUpDTO)
			Dim lUoW As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
			Return lUoW.ValueFormatter.GetLookUpValues(id)
		End Function

		<HttpGet>
		<ActionExceptionMessage("GetLookUpValues")>
		Public Function GetLookUpValues() As IEnumerable(Of LookUpDTO)
			Dim lUoW As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
			Return lUoW.ValueFormatter.GetLookUpValues()
		End Function

		<HttpGet>
		<ActionExceptionMessage("GetDefaultSystemFormat")>
		Public Function GetDefaultSystemFormat() As String
			Dim lUoW As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
			Return lUoW.SystemConfiguration.DefaultFormat
		End Function

		<HttpGet>
		Public Function GetVariableFormatRanges(count As Decimal?) As List(Of FormatDTO)
			Dim lVariableFormatRanges As New List(Of FormatDTO)

			' Only this action wraps its unit of work in Using, so it is disposed as soon as the
			' formats have been read.
			Using lUoW As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
				lVariableFormatRanges = lUoW.SystemConfiguration.GetAllVariableFormats(count)
			End Using

			Return lVariableFormatRanges
		End Function
	End Class
End Namespace
