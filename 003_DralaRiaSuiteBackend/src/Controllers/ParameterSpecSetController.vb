' Returns parameter specification sets through the Interspec layer of a new unit of work. The two
' GetSpecSetFromParameter overloads differ only by the entity version argument and route to
' different repositories.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
	Public Class ParameterSpecSetController
		Inherits BaseController

		<ActionExceptionMessage("GetSpecSetCopyOfParameterProfile")>
		Public Function GetSpecSetCopyOfParameterProfile(id As Decimal, version As Decimal) As IQueryable(Of ParameterPPSGSpecificationDTO)
			Return CreateUnitOfWork().Interspec.InfoFieldParameterSpecSet.GetSpecSetCopyOfParameterProfile(id:=id, version:=version)
		End Function

		Public Function GetSpecSetFromParameter(aIcNode As Decimal, aIiNode As Decimal, aParamId As Decimal, aParamVersion As Decimal, aEntity As Decimal, aEntityVersion As Decimal) As ParameterPPSGFullDTO
			' With an entity version the call goes to InfoFieldParameterSpecSet, and the entity
			' arguments move to the front of the repository's parameter list.
			Return CreateUnitOfWork().Interspec.InfoFieldParameterSpecSet.GetSpecSetFromParameter(aEntity, aEntityVersion, aIcNode, aIiNode, aParamId, aParamVersion)
		End Function

		Public Function GetSpecSetFromParameter(aIcNode As Decimal, aIiNode As Decimal, aParamId As Decimal, aParamVersion As Decimal, aEntity As Decimal) As ParameterPPSGFullDTO
			' Without an entity version the lookup is served by RequestInfoFieldParameterSpecSet
			' instead.
			Return CreateUnitOfWork().Interspec.RequestInfoFieldParameterSpecSet.GetSpecSetFromParameter(aEntity, aIcNode, aIiNode, aParamId, aParamVersion)
		End Function
	End Class
End Namespace
