' Stand-in for the LIMS business layer's multi-column value lists: rows of a stored kind (columnType) shown in the named columns (columnID, comma separated), filtered and paged.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class MultiColumnHelperDTO
        Public Property columnType As String
        Public Property columnID As String
        Public Property TaskId As Decimal?
        Public Property TaskVersion As Decimal?
        Public Property Sequence As Decimal?
        Public Property Filter As String
        Public Property Skip As Integer
        Public Property Take As Integer
    End Class

    Public Class MultiColumnValueListDTO
        Public Property Columns As List(Of String)
        Public Property Values As List(Of Dictionary(Of String, Object))
        Public Property Total As Integer
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property MultiColumn As MultiColumnService
        ReadOnly Property TaskKeys As TaskKeyService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property MultiColumn As MultiColumnService Implements Interfaces.Factory.IBusinessObjectFactory.MultiColumn
            Get
                Return New MultiColumnService(Me)
            End Get
        End Property
        Public ReadOnly Property TaskKeys As TaskKeyService Implements Interfaces.Factory.IBusinessObjectFactory.TaskKeys
            Get
                Return New TaskKeyService(Me)
            End Get
        End Property
    End Class

    Public Class MultiColumnService
        Private ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub
        Private Function Rows(aColumnType As String, aColumns As List(Of String), aFilter As String) As List(Of Dictionary(Of String, Object))
            Dim lType = GetType(DataStore).Assembly.GetTypes().FirstOrDefault(Function(t) t.Name = aColumnType)
            If lType Is Nothing Then Throw New BusinessException($"Unknown column type {aColumnType}.")
            Dim lTable = DirectCast(GetType(DataStore).GetMethod("Table").MakeGenericMethod(lType).Invoke(Uow.Store, Nothing), IList)
            Return lTable.Cast(Of Object).Select(Function(r) aColumns.ToDictionary(Function(c) c, Function(c) lType.GetProperty(c)?.GetValue(r))).
                Where(Function(r) String.IsNullOrEmpty(aFilter) OrElse r.Values.Any(Function(v) If(v?.ToString(), "").IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
        End Function
        Public Function GetFilteredValueList(aData As MultiColumnHelperDTO) As MultiColumnValueListDTO
            Dim lColumns = aData.columnID.Split(","c).Select(Function(c) c.Trim()).ToList()
            Dim lRows = Rows(aData.columnType, lColumns, aData.Filter)
            Return New MultiColumnValueListDTO With {.Columns = lColumns, .Total = lRows.Count, .Values = lRows.Skip(aData.Skip).Take(If(aData.Take > 0, aData.Take, lRows.Count)).ToList()}
        End Function
        Public Function GetFilteredValueListMetadata(aData As MultiColumnHelperDTO) As MultiColumnValueListDTO
            Dim lList = GetFilteredValueList(aData)
            lList.Values = Nothing
            Return lList
        End Function
    End Class

    ' Value lists of existing task keys: the key (task, version, sequence) names the column type and columns.
    Partial Public Class TaskKeyService
        Private ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub
        Private Function OfKey(aData As MultiColumnHelperDTO) As MultiColumnHelperDTO
            If aData.TaskId Is Nothing Then Return aData
            Dim lKey = Uow.TaskDefinition.GetFull(aData.TaskId.Value, If(aData.TaskVersion, 1D)).TaskKeys.FirstOrDefault(Function(k) Equals(k.Sequence, aData.Sequence))
            If lKey Is Nothing Then Throw New BusinessException($"Task {aData.TaskId} has no key {aData.Sequence}.")
            Return New MultiColumnHelperDTO With {.columnType = lKey.ColumnType, .columnID = lKey.ColumnId, .Filter = aData.Filter, .Skip = aData.Skip, .Take = aData.Take}
        End Function
        Public Function GetFilteredValueList(aData As MultiColumnHelperDTO) As MultiColumnValueListDTO
            Return Uow.MultiColumn.GetFilteredValueList(OfKey(aData))
        End Function
        Public Function GetFilteredValueListMetadata(aColumnType As String, aColumnId As String) As MultiColumnValueListDTO
            Return Uow.MultiColumn.GetFilteredValueListMetadata(New MultiColumnHelperDTO With {.columnType = aColumnType, .columnID = aColumnId})
        End Function
    End Class
End Namespace
