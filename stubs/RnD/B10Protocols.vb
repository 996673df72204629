' Stand-in for the LIMS business layer's conditions, condition sets and stability protocols (time points by condition sets, with the sample types of each cell).
Imports RnD.Common.Interfaces
Imports RnD.Common.Exceptions
Imports RnD.BusinessLayer.Interfaces.Model

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ConditionDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class ConditionSetHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class ConditionSetFullDTO : Inherits ConditionSetHeaderDTO
        Public Property Conditions As New List(Of Decimal)
    End Class

    Public Class ProtocolHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
    End Class

    Partial Public Class ProtocolFullDTO
        Public Property Version As Decimal?
        Public Property Description As String
        Public Property TimePoints As New List(Of ProtocolTimePointDTO)
        Public Property ConditionSets As New List(Of ProtocolConditionSetDTO)
        Public Property Cells As New List(Of ProtocolCellSampleTypeFullDTO)
    End Class

    Partial Public Class ProtocolTimePointDTO
        Public Property Description As String
    End Class

    Partial Public Class ProtocolConditionSetDTO
        Public Property Description As String
    End Class

    Partial Public Class ProtocolCellSampleTypeFullDTO
        Public Property TimePoint As Decimal?
        Public Property ConditionSet As Decimal?
        Public Property SampleType As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Condition As ConditionService
        ReadOnly Property ConditionSet As ConditionSetService
        ReadOnly Property Protocol As ProtocolService
        ReadOnly Property Protocols As ProtocolService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Condition As ConditionService Implements Interfaces.Factory.IBusinessObjectFactory.Condition
            Get
                Return New ConditionService(Me)
            End Get
        End Property
        Public ReadOnly Property ConditionSet As ConditionSetService Implements Interfaces.Factory.IBusinessObjectFactory.ConditionSet
            Get
                Return New ConditionSetService(Me)
            End Get
        End Property
        Public ReadOnly Property Protocol As ProtocolService Implements Interfaces.Factory.IBusinessObjectFactory.Protocol, Interfaces.Factory.IBusinessObjectFactory.Protocols
            Get
                Return New ProtocolService(Me)
            End Get
        End Property
    End Class

    Public Class ConditionService
        Inherits Table(Of ConditionDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetConditions() As IEnumerable(Of ConditionDTO)
            Return All().OrderBy(Function(c) c.Description)
        End Function
    End Class

    Public Class ConditionSetService
        Inherits Table(Of ConditionSetFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetHeaders() As IQueryable(Of ConditionSetHeaderDTO)
            Return All().Select(Function(c) New ConditionSetHeaderDTO With {.Id = c.Id, .Description = c.Description}).AsQueryable()
        End Function
        Public Function GetFull(aId As Decimal) As ConditionSetFullDTO
            Dim lItem = Samples.Copy(Of ConditionSetFullDTO)(Find(aId))
            If lItem Is Nothing Then Throw New BusinessException($"Condition set {aId} does not exist.")
            Return lItem
        End Function
        Public Function GetEmpty() As ConditionSetFullDTO
            Return New ConditionSetFullDTO
        End Function
        Public Sub Update(aItem As ConditionSetFullDTO, aOriginal As ConditionSetFullDTO)
            Save(aItem)
        End Sub
    End Class

    Public Class ProtocolService
        Inherits VersionedTable(Of ProtocolFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetProtocolsHeader() As IEnumerable(Of ProtocolHeaderDTO)
            Return All().Select(Function(p) New ProtocolHeaderDTO With {.Id = p.Id, .Version = p.Version, .Description = p.Description})
        End Function
        Public Function CreateProtocol() As ProtocolFullDTO
            Return New ProtocolFullDTO With {.Version = 1D}
        End Function
        Public Sub UpdateProtocol(aProtocol As ProtocolFullDTO, aOriginal As ProtocolFullDTO)
            Save(aProtocol)
        End Sub
        Public Function GetMatrixHeader(aId As Decimal, aVersion As Decimal) As Data.DataTable
            Dim lTable As New Data.DataTable("MatrixHeader")
            lTable.Columns.Add("TimePoint", GetType(Decimal))
            lTable.Columns.Add("Description", GetType(String))
            For Each lPoint In GetFull(aId, aVersion).TimePoints
                lTable.Rows.Add(lPoint.Id, lPoint.Description)
            Next
            Return lTable
        End Function
        ' One row a condition set, one column a time point holding the number of sample types of that cell.
        Public Function GetMatrix(aId As Decimal, aVersion As Decimal) As Data.DataTable
            Dim lProtocol = GetFull(aId, aVersion)
            Dim lTable As New Data.DataTable("Matrix")
            lTable.Columns.Add("ConditionSet", GetType(String))
            lProtocol.TimePoints.ForEach(Sub(t) lTable.Columns.Add(t.Description, GetType(Integer)))
            For Each lConditionSet In lProtocol.ConditionSets
                lTable.Rows.Add({CObj(lConditionSet.Description)}.Concat(lProtocol.TimePoints.Select(Function(t) CObj(lProtocol.Cells.Where(Function(c) Equals(c.TimePoint, t.Id) AndAlso Equals(c.ConditionSet, lConditionSet.Id)).Count()))).ToArray())
            Next
            Return lTable
        End Function
    End Class
End Namespace
