' Stand-in for the LIMS business layer's parameter specification sets of info fields: copied from a parameter profile, or stored per entity, info card node, info field node and parameter.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class ParameterPPSGSpecificationDTO
        Public Property ParameterProfile As Decimal?
        Public Property ParameterProfileVersion As Decimal?
        Public Property ParameterDefinition As Decimal?
        Public Property Sequence As Decimal?
    End Class

    ' The specification set of a parameter in an info field; EntityVersion is empty for a request.
    Partial Public Class ParameterPPSGFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Entity As Decimal?
        Public Property EntityVersion As Decimal?
        Public Property IcNode As Decimal?
        Public Property IiNode As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterVersion As Decimal?
        Public Property Specs As New List(Of ParameterPPSGSpecificationDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class InterspecServices
        Public ReadOnly Property InfoFieldParameterSpecSet As InfoFieldParameterSpecSetService
            Get
                Return New InfoFieldParameterSpecSetService(mUow, "Specification")
            End Get
        End Property
        Public ReadOnly Property RequestInfoFieldParameterSpecSet As InfoFieldParameterSpecSetService
            Get
                Return New InfoFieldParameterSpecSetService(mUow, "Request")
            End Get
        End Property
    End Class

    ' Side is Specification or Request: the grid values filled in on specifications or on requests.
    Partial Public Class InfoFieldParameterSpecSetService
        Inherits Table(Of ParameterPPSGFullDTO)
        Private ReadOnly mSide As String
        Public Function GetSpecSetCopyOfParameterProfile(id As Decimal, version As Decimal) As IQueryable(Of ParameterPPSGSpecificationDTO)
            Dim lProfile = Uow.ParameterProfile.Find(id, version)
            If lProfile Is Nothing Then Throw New BusinessException($"Parameter profile {id} version {version} does not exist.")
            Return lProfile.ParameterDefinitions.SelectMany(Function(d) d.Specs.Select(Function(s) New ParameterPPSGSpecificationDTO With {.ParameterProfile = id, .ParameterProfileVersion = version, .ParameterDefinition = d.ParameterDefinition, .Sequence = d.Sequence, .Item = Uow.ParameterDefinition.GetFull(d.ParameterDefinition, Nothing).ShortDescription, .Value = s.Description})).ToList().AsQueryable()
        End Function
        Private Function Stored(aEntity As Decimal, aEntityVersion As Decimal?, aIcNode As Decimal, aIiNode As Decimal, aParameter As Decimal, aParameterVersion As Decimal) As ParameterPPSGFullDTO
            Dim lItem = All().FirstOrDefault(Function(s) Equals(s.Entity, CType(aEntity, Decimal?)) AndAlso Equals(s.EntityVersion, aEntityVersion) AndAlso Equals(s.IcNode, CType(aIcNode, Decimal?)) AndAlso Equals(s.IiNode, CType(aIiNode, Decimal?)) AndAlso Equals(s.Parameter, CType(aParameter, Decimal?)) AndAlso Equals(s.ParameterVersion, CType(aParameterVersion, Decimal?)))
            If lItem Is Nothing Then Throw New BusinessException($"Parameter {aParameter} has no specification set in info field node {aIiNode} of info card node {aIcNode} of {aEntity}.")
            Return lItem
        End Function
        Public Function GetSpecSetFromParameter(aEntity As Decimal, aEntityVersion As Decimal, aIcNode As Decimal, aIiNode As Decimal, aParameter As Decimal, aParameterVersion As Decimal) As ParameterPPSGFullDTO
            Return Stored(aEntity, aEntityVersion, aIcNode, aIiNode, aParameter, aParameterVersion)
        End Function
        Public Function GetSpecSetFromParameter(aEntity As Decimal, aIcNode As Decimal, aIiNode As Decimal, aParameter As Decimal, aParameterVersion As Decimal) As ParameterPPSGFullDTO
            Return Stored(aEntity, Nothing, aIcNode, aIiNode, aParameter, aParameterVersion)
        End Function
    End Class
End Namespace
