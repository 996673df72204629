' Stand-in for the LIMS business layer's formulation comparison: stored formulations (formulation materials) side by side by their results, components and favourites.
Imports RnD.BusinessLayer.Interfaces.FWB.Model
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.FWB.Model
    Partial Public Class FormulationMaterialDTO
        Public Property MaterialUniqueID As Decimal
        Public Property MaterialValue As String
        Public Property Description As String
        Public Property Quantity As Decimal?
        Public Property Level As Decimal
        Public Property Materials As New List(Of FormulationMaterialDTO)
        Public Property Parameters As New List(Of FormulationParameterDTO)
    End Class

    Partial Public Class FormulationParameterDTO
        Public Property Description As String
        Public Property Value As Decimal?
    End Class

    Public Class FormulationFavoriteDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Formulation As Decimal?
        Public Property Description As String
        Public Property Value As Decimal?
    End Class

    Public Class FormulationCompareDTO : Inherits BaseDTO
        Public Property Field As String
        Public Property Description As String
    End Class

    Public Class FormulationCompareGridHeaderDTO : Inherits BaseDTO
        Public Property Columns As New List(Of String)
    End Class

    Public Class FormulationCompareRowDTO : Inherits BaseDTO
        Public Property Description As String
        Public Property Values As New List(Of String)
    End Class

    Public Class FormulationCompareResultsTreeListDTO : Inherits BaseDTO
        Public Property Rows As New List(Of FormulationCompareRowDTO)
    End Class

    Public Class MaterialComponentCompareDTO : Inherits FormulationCompareResultsTreeListDTO
    End Class

    Public Class MaterialFavoriteCompareDTO : Inherits FormulationCompareResultsTreeListDTO
    End Class

    Public Class FormulationCompareParameters
        Public Property Formulations As List(Of Decimal?)
        Public Property ValueField As String
        Public Property ComparisonType As String
        Public Property Format As String
        Public Property GroupingList As List(Of String)
    End Class

    Public Class FormulationComponentCompareParameters
        Public Property Formulations As List(Of Decimal?)
        Public Property MaterialValue As String
        Public Property Level As Decimal
        Public Property ComparisonType As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
    Public Class RnDSuiteTreeListCompareHeaderDTO : Inherits BaseDTO
        Public Property Columns As New List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class FwbServices
        Public ReadOnly Property FormulationCompare As FormulationCompare
            Get
                Return New FormulationCompare(mUow)
            End Get
        End Property
    End Class

    Public Class FormulationCompare
        Inherits Table(Of FormulationMaterialDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetFormulation(aId As Decimal?) As FormulationMaterialDTO
            Dim lFormulation = Samples.Copy(Of FormulationMaterialDTO)(Find(aId))
            If lFormulation Is Nothing Then Throw New BusinessException($"Formulation {aId} does not exist.")
            Return lFormulation
        End Function

        Private Function Columns(aFormulations As List(Of Decimal?)) As List(Of String)
            Return aFormulations.Select(Function(f) GetFormulation(f).Description).ToList()
        End Function

        ' One row per key; a value per formulation, as difference to the first formulation when the comparison type says so.
        Private Shared Function Compare(aValues As List(Of Dictionary(Of String, Decimal?)), aComparisonType As String, aFormat As String) As List(Of FormulationCompareRowDTO)
            Return aValues.SelectMany(Function(v) v.Keys).Distinct().Select(Function(k) New FormulationCompareRowDTO With {.Description = k, .Values = aValues.Select(Function(v)
                                                                                                                                                                        Dim lValue = If(v.ContainsKey(k), v(k), Nothing)
                                                                                                                                                                        If aComparisonType = "Difference" AndAlso lValue.HasValue Then lValue -= If(aValues(0).ContainsKey(k), aValues(0)(k), 0D)
                                                                                                                                                                        Return lValue?.ToString(If(String.IsNullOrEmpty(aFormat), "G29", aFormat), Globalization.CultureInfo.InvariantCulture)
                                                                                                                                                                    End Function).ToList()}).ToList()
        End Function

        Public Shared Function Components(aMaterial As FormulationMaterialDTO) As IEnumerable(Of FormulationMaterialDTO)
            Return aMaterial.Materials.SelectMany(Function(m) {m}.Concat(Components(m)))
        End Function

        Public Function GetFormulationLayoutProperties(aFormulation As Decimal) As IEnumerable(Of FormulationCompareDTO)
            Return GetFormulation(aFormulation).Parameters.Select(Function(p) New FormulationCompareDTO With {.Field = DataStore.KeyText(p.Id), .Description = p.Description})
        End Function

        Public Function LoadComparisonResultsHeader(aFormulations As List(Of Decimal?)) As RnDSuiteTreeListCompareHeaderDTO
            Return New RnDSuiteTreeListCompareHeaderDTO With {.Columns = Columns(aFormulations)}
        End Function

        Public Function LoadComponentComparisonResultsHeader(aFormulations As List(Of Decimal?)) As FormulationCompareGridHeaderDTO
            Return New FormulationCompareGridHeaderDTO With {.Columns = Columns(aFormulations)}
        End Function

        ' The formulations' parameters (the field names which parameter property to compare), optionally only those in the grouping list.
        Public Function LoadComparisonResults(aFormulations As List(Of Decimal?), aValueField As String, aComparisonType As String, aFormat As String, aGroupingList As List(Of String)) As FormulationCompareResultsTreeListDTO
            Dim lField = GetType(FormulationParameterDTO).GetProperty(If(aValueField, "Value"))
            Dim lValues = aFormulations.Select(Function(f) GetFormulation(f).Parameters.Where(Function(p) If(aGroupingList, New List(Of String)).Count = 0 OrElse aGroupingList.Contains(p.Description)).
                                                   ToDictionary(Function(p) p.Description, Function(p) CType(lField.GetValue(p), Decimal?))).ToList()
            Return New FormulationCompareResultsTreeListDTO With {.Rows = Compare(lValues, aComparisonType, aFormat)}
        End Function

        ' The quantities of the components on a level, under the material with the given value (any material when none is given).
        Public Function LoadComponentComparisonData(aFormulations As List(Of Decimal?), aMaterialValue As String, aLevel As Decimal, aComparisonType As String) As MaterialComponentCompareDTO
            Dim lValues = aFormulations.Select(Function(f) Components(GetFormulation(f)).Where(Function(p) String.IsNullOrEmpty(aMaterialValue) OrElse p.MaterialValue = aMaterialValue).
                                                   SelectMany(Function(p) If(String.IsNullOrEmpty(aMaterialValue), {p}, Components(p))).Where(Function(m) m.Level = aLevel).
                                                   GroupBy(Function(m) m.Description).ToDictionary(Function(g) g.Key, Function(g) CType(g.Sum(Function(m) If(m.Quantity, 0D)), Decimal?))).ToList()
            Return New MaterialComponentCompareDTO With {.Rows = Compare(lValues, aComparisonType, Nothing)}
        End Function

        Private Function Favorites(aFormulation As Decimal?) As IEnumerable(Of FormulationFavoriteDTO)
            Return Uow.Table(Of FormulationFavoriteDTO)().All().Where(Function(f) Equals(f.Formulation, aFormulation))
        End Function

        Public Function FormulationHasFavorites(aFormulation As Decimal) As Boolean
            Return Favorites(aFormulation).Any()
        End Function

        Public Function GetFormulationFavoritesHeaderData(aFormulations As List(Of Decimal?)) As FormulationCompareGridHeaderDTO
            Return New FormulationCompareGridHeaderDTO With {.Columns = Columns(aFormulations.Where(Function(f) Favorites(f).Any()).ToList())}
        End Function

        Public Function GetFormulationFavoritesComparisonData(aFormulations As List(Of Decimal?)) As MaterialFavoriteCompareDTO
            Dim lValues = aFormulations.Where(Function(f) Favorites(f).Any()).Select(Function(f) Favorites(f).ToDictionary(Function(v) v.Description, Function(v) v.Value)).ToList()
            Return New MaterialFavoriteCompareDTO With {.Rows = Compare(lValues, Nothing, Nothing)}
        End Function
    End Class
End Namespace
