' Stand-in for the LIMS business layer's formulation builder: sheets of formulation columns and material rows (a tree) with a quantity cell per column, their loading, calculation and saving; formula workbenches of requests.
Imports RnD.BusinessLayer.Interfaces.FWB.Model
Imports RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.FWB.Model
    Partial Public Class FormulationBuilderDTO
        Public Property Description As String
        Public Property Columns As New List(Of FormulationBuilderColumnDTO)
        Public Property Rows As New List(Of FormulationBuilderRowDTO)
    End Class

    Partial Public Class FormulationBuilderColumnDTO
        Public Property Description As String
        Public Property Total As Decimal?
    End Class

    Partial Public Class FormulationBuilderRowDTO
        Public Property MaterialValue As String
        Public Property Description As String
        Public Property ParentId As Decimal?
        Public Property Level As Decimal
        Public Property Cells As New List(Of FormulationBuilderRowCellDTO)
    End Class

    Partial Public Class FormulationBuilderRowCellDTO
        Public Property Column As Decimal?
        Public Property Quantity As Decimal?
    End Class

    Partial Public Class FormulaWorkbenchDTO
        Public Property RequestId As Decimal
        Public Property FormulationMaterial As FormulationMaterialDTO
    End Class

    Public Class FormulationBuilderData : Inherits BaseDTO
        Public Property Count As Integer
        Public Property Sheets As List(Of FormulationBuilderDTO)
    End Class

    Public Class FormulationBuilderLoadResultDTO : Inherits BaseDTO
        Public Property Columns As New List(Of FormulationBuilderColumnDTO)
        Public Property Rows As New List(Of FormulationBuilderRowDTO)
        Public Property Cells As New List(Of FormulationBuilderRowCellDTO)
    End Class

    Public Class NewFormulationResultDTO : Inherits BaseDTO
        Public Property Column As FormulationBuilderColumnDTO
        Public Property Cells As List(Of FormulationBuilderRowCellDTO)
    End Class

    Public Class FormulationBuilderResultDTO : Inherits BaseDTO
        Public Property Column As Decimal?
        Public Property Total As Decimal
        Public Property Rows As List(Of FormulationBuilderRowDTO)
    End Class

    Public Class FormulationBuilderResultForAllDTO : Inherits BaseDTO
        Public Property Results As New List(Of FormulationBuilderResultDTO)
    End Class

    Public Class FormulationBuilderTriggerCalculationsParameters
        Public Property Sheet As FormulationBuilderDTO
        Public Property Column As Decimal?
    End Class

    Public Class FormulationBuilderTriggerCalculationsOnRemoveParameters
        Public Property Sheet As FormulationBuilderDTO
        Public Property Rows As List(Of Decimal?)
    End Class

    Public Class FormulationBuilderTriggerCalculationsOnMaterialMoveParameters
        Public Property Sheet As FormulationBuilderDTO
        Public Property Row As Decimal?
        Public Property NewParent As Decimal?
    End Class

    Public Class FormulationBuilderTriggerCalculationsOnRemoveSingleParameters
        Public Property Sheet As FormulationBuilderDTO
        Public Property Column As Decimal?
        Public Property Row As Decimal?
    End Class

    Public Class FormulationBuilderSaveDTO
        Public Property Sheet As FormulationBuilderDTO
    End Class

    Public Class FormulationBuilderSaveResult
        Public Property Id As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer
    ' A named sequence of unique ids; it counts outside the unit of work, as a database sequence does.
    Public Class IdSequence
        Public Property Id As String
        Public Property Value As Decimal
    End Class

    Partial Public Class ObjectFactory
        Public Function NextUniqueId(aSequence As String, Optional aFloor As Decimal = 1D) As Decimal
            SyncLock Store.SyncRoot
                Dim lSequence = Store.Table(Of IdSequence)().FirstOrDefault(Function(s) s.Id = aSequence)
                If lSequence Is Nothing Then
                    lSequence = New IdSequence With {.Id = aSequence}
                    Store.Table(Of IdSequence)().Add(lSequence)
                End If
                lSequence.Value = Math.Max(lSequence.Value + 1D, aFloor)
                Return lSequence.Value
            End SyncLock
        End Function
    End Class

    Partial Public Class FwbServices
        Public ReadOnly Property FormulationBuilder As FormulationBuilder
            Get
                Return New FormulationBuilder(mUow)
            End Get
        End Property
        Public ReadOnly Property FormulaWorkbench As FormulaWorkbenches
            Get
                Return New FormulaWorkbenches(mUow)
            End Get
        End Property
    End Class

    Public Class FormulaWorkbenches
        Inherits Table(Of FormulaWorkbenchDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aRequest As Decimal?) As FormulaWorkbenchDTO
            Dim lWorkbench = Samples.Copy(Of FormulaWorkbenchDTO)(All().FirstOrDefault(Function(w) Equals(w.RequestId, aRequest)))
            If lWorkbench Is Nothing Then Throw New BusinessException($"Request {aRequest} has no formula workbench.")
            Return lWorkbench
        End Function
    End Class

    Public Class FormulationBuilder
        Inherits Table(Of FormulationBuilderDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function LoadFormulationBuilder(aSheet As Decimal) As FormulationBuilderDTO
            Dim lSheet = Samples.Copy(Of FormulationBuilderDTO)(Find(aSheet))
            If lSheet Is Nothing Then Throw New BusinessException($"Formulation sheet {aSheet} does not exist.")
            Return lSheet
        End Function

        Public Function GetFormulationBuilderSheets(aFilter As String, aTake As Integer, aSkip As Integer) As FormulationBuilderData
            Dim lSheets = All().Where(Function(s) If(s.Description, "").IndexOf(If(aFilter, ""), StringComparison.OrdinalIgnoreCase) >= 0).Select(Function(s) New FormulationBuilderDTO With {.Id = s.Id, .Description = s.Description}).ToList()
            Return New FormulationBuilderData With {.Count = lSheets.Count, .Sheets = lSheets.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function

        Public Function GetFormulationBuilderMaterialUniqueID() As Decimal
            Return Uow.NextUniqueId("FormulationBuilderMaterial", All().SelectMany(Function(s) s.Rows).Select(Function(x) CDec(If(x.Id, 0D))).DefaultIfEmpty(0D).Max() + 1D)
        End Function

        Public Function GetFormulationBuilderFormulationUniqueID() As Decimal
            Return Uow.NextUniqueId("FormulationBuilderFormulation", All().SelectMany(Function(s) s.Columns).Select(Function(x) CDec(If(x.Id, 0D))).DefaultIfEmpty(0D).Max() + 1D)
        End Function

        ' An empty cell per formulation column, else aCells empty cells.
        Private Shared Function EmptyCells(aFormulations As List(Of FormulationBuilderColumnDTO), aCells As Integer) As List(Of FormulationBuilderRowCellDTO)
            If If(aFormulations?.Count, 0) > 0 Then Return aFormulations.Select(Function(f) New FormulationBuilderRowCellDTO With {.Column = f.Id}).ToList()
            Return Enumerable.Range(0, aCells).Select(Function(i) New FormulationBuilderRowCellDTO).ToList()
        End Function

        Public Function GetNewFormulationColumn(aSheet As Decimal, aCells As Integer) As NewFormulationResultDTO
            Dim lId = GetFormulationBuilderFormulationUniqueID()
            Return New NewFormulationResultDTO With {.Column = New FormulationBuilderColumnDTO With {.Id = lId, .Description = $"Formulation {lId}"}, .Cells = Enumerable.Range(0, aCells).Select(Function(i) New FormulationBuilderRowCellDTO With {.Column = lId}).ToList()}
        End Function

        ' A row per material of the tree, under aParent, with empty cells and the material's quantity in aColumn.
        Private Function Rows(aMaterials As IEnumerable(Of FormulationMaterialDTO), aParent As Decimal?, aLevel As Decimal, aFormulations As List(Of FormulationBuilderColumnDTO), aCells As Integer, aColumn As Decimal?) As IEnumerable(Of FormulationBuilderRowDTO)
            Return aMaterials.SelectMany(Function(m)
                                             Dim lRow = New FormulationBuilderRowDTO With {.Id = GetFormulationBuilderMaterialUniqueID(), .MaterialValue = m.MaterialValue, .Description = m.Description, .ParentId = aParent, .Level = aLevel, .Cells = EmptyCells(aFormulations, aCells)}
                                             If aColumn IsNot Nothing Then lRow.Cells.Add(New FormulationBuilderRowCellDTO With {.Column = aColumn, .Quantity = m.Quantity})
                                             Return {lRow}.Concat(Rows(m.Materials, lRow.Id, aLevel + 1D, aFormulations, aCells, aColumn)).ToList()
                                         End Function).ToList()
        End Function

        ' The request's formula workbench as a new column, with its materials as rows; aCells empty cells of the new column for the sheet's rows.
        Public Function LoadFormulaWorkbench(aRequest As Decimal, aCells As Integer, aFormulations As List(Of FormulationBuilderColumnDTO)) As FormulationBuilderLoadResultDTO
            Dim lMaterial = Uow.FWB.FormulaWorkbench.GetFull(aRequest).FormulationMaterial
            Dim lColumn = New FormulationBuilderColumnDTO With {.Id = GetFormulationBuilderFormulationUniqueID(), .Description = lMaterial.Description}
            Return New FormulationBuilderLoadResultDTO With {.Columns = If(aFormulations, New List(Of FormulationBuilderColumnDTO)).Concat({lColumn}).ToList(),
                .Rows = Rows(lMaterial.Materials, Nothing, 1D, aFormulations, 0, lColumn.Id).ToList(), .Cells = Enumerable.Range(0, aCells).Select(Function(i) New FormulationBuilderRowCellDTO With {.Column = lColumn.Id}).ToList()}
        End Function

        ' The materials under the parent row; with the bill of materials, each with its components (the stored formulation of the material).
        Public Function LoadMaterialWithBOM(aExplosion As BillOfMaterialExplosionParametersDTO, aMaterials As List(Of FormulationBuilderRowDTO), aParent As Decimal?, aParentLevel As Decimal, aFormulations As List(Of FormulationBuilderColumnDTO), aIsLoadAsSpec As Boolean, aCells As Integer) As FormulationBuilderLoadResultDTO
            Dim lMaterials = aMaterials.Select(Function(m) New FormulationMaterialDTO With {.MaterialValue = m.MaterialValue, .Description = m.Description,
                .Materials = If(Uow.FWB.FormulationCompare.All().SelectMany(Function(f) {f}.Concat(FormulationCompare.Components(f))).FirstOrDefault(Function(f) f.MaterialValue = m.MaterialValue)?.Materials, New List(Of FormulationMaterialDTO))})
            Return New FormulationBuilderLoadResultDTO With {.Columns = aFormulations, .Rows = Rows(lMaterials, aParent, aParentLevel + 1D, aFormulations, aCells, Nothing).ToList()}
        End Function

        Public Function LoadMaterialWithoutBOM(aParent As FormulationBuilderRowDTO, aMaterial As FormulationBuilderRowDTO, aFormulations As List(Of FormulationBuilderColumnDTO), aIsLoadAsSpec As Boolean, aCells As Integer) As FormulationBuilderLoadResultDTO
            Dim lMaterial = New FormulationMaterialDTO With {.MaterialValue = aMaterial.MaterialValue, .Description = aMaterial.Description}
            Return New FormulationBuilderLoadResultDTO With {.Columns = aFormulations, .Rows = Rows({lMaterial}, aParent?.Id, If(aParent?.Level, 0D) + 1D, aFormulations, aCells, Nothing).ToList()}
        End Function

        ' A parent row's quantity is the sum of its children's; the column's total the sum of the top rows'.
        Private Shared Function Quantity(aSheet As FormulationBuilderDTO, aRow As FormulationBuilderRowDTO, aColumn As Decimal?) As Decimal
            Dim lChildren = aSheet.Rows.Where(Function(r) Equals(r.ParentId, aRow.Id)).ToList()
            Dim lCell = aRow.Cells.FirstOrDefault(Function(c) Equals(c.Column, aColumn))
            If lChildren.Any() Then
                If lCell Is Nothing Then lCell = New FormulationBuilderRowCellDTO With {.Column = aColumn} : aRow.Cells.Add(lCell)
                lCell.Quantity = lChildren.Sum(Function(c) Quantity(aSheet, c, aColumn))
            End If
            Return If(lCell?.Quantity, 0D)
        End Function

        Private Shared Function Calculate(aSheet As FormulationBuilderDTO, aColumn As Decimal?) As FormulationBuilderResultDTO
            Dim lTotal = aSheet.Rows.Where(Function(r) r.ParentId Is Nothing).Sum(Function(r) Quantity(aSheet, r, aColumn))
            Dim lColumn = aSheet.Columns.FirstOrDefault(Function(c) Equals(c.Id, aColumn))
            If lColumn IsNot Nothing Then lColumn.Total = lTotal
            Return New FormulationBuilderResultDTO With {.Column = aColumn, .Total = lTotal, .Rows = aSheet.Rows}
        End Function

        Private Shared Function CalculateAll(aSheet As FormulationBuilderDTO) As FormulationBuilderResultForAllDTO
            Return New FormulationBuilderResultForAllDTO With {.Results = aSheet.Columns.Select(Function(c) Calculate(aSheet, c.Id)).ToList()}
        End Function

        Public Function TriggerCalculations(aParameters As FormulationBuilderTriggerCalculationsParameters) As FormulationBuilderResultDTO
            Return Calculate(aParameters.Sheet, aParameters.Column)
        End Function

        ' The rows and their descendants leave the sheet.
        Public Function TriggerCalculationsOnRemove(aParameters As FormulationBuilderTriggerCalculationsOnRemoveParameters) As FormulationBuilderResultForAllDTO
            Dim lSheet = aParameters.Sheet
            lSheet.Rows.RemoveAll(Function(r) aParameters.Rows.Contains(r.Id))
            While lSheet.Rows.RemoveAll(Function(r) r.ParentId IsNot Nothing AndAlso Not lSheet.Rows.Any(Function(p) Equals(p.Id, r.ParentId))) > 0
            End While
            Return CalculateAll(lSheet)
        End Function

        Public Function TriggerCalculationsOnMaterialMove(aParameters As FormulationBuilderTriggerCalculationsOnMaterialMoveParameters) As FormulationBuilderResultForAllDTO
            Dim lRow = aParameters.Sheet.Rows.First(Function(r) Equals(r.Id, aParameters.Row))
            lRow.ParentId = aParameters.NewParent
            lRow.Level = If(aParameters.Sheet.Rows.FirstOrDefault(Function(r) Equals(r.Id, aParameters.NewParent))?.Level, 0D) + 1D
            Return CalculateAll(aParameters.Sheet)
        End Function

        ' The material leaves one formulation column: its cell there is emptied.
        Public Function TriggerCalculationsOnRemoveSingle(aParameters As FormulationBuilderTriggerCalculationsOnRemoveSingleParameters) As FormulationBuilderResultDTO
            aParameters.Sheet.Rows.First(Function(r) Equals(r.Id, aParameters.Row)).Cells.RemoveAll(Function(c) Equals(c.Column, aParameters.Column))
            Return Calculate(aParameters.Sheet, aParameters.Column)
        End Function

        Public Function GetAttributeDescription() As String
            Return Uow.Table(Of SystemSetting)().Find("FormulationBuilderAttribute")?.Value
        End Function

        Public Overloads Function Save(aSaveData As FormulationBuilderSaveDTO) As FormulationBuilderSaveResult
            Return New FormulationBuilderSaveResult With {.Id = MyBase.Save(aSaveData.Sheet).Id}
        End Function
    End Class
End Namespace
