' Stand-in for the LIMS business layer's worksheet types, worksheets and plates: copies of the B8 declarations (B8Types.vb, B8Worksheets.vb, B8Plates.vb) that B11 builds on; drop this file when B8 is merged.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class WorksheetTypeHeaderDTO
        Public Property Version As Decimal?
    End Class

    Public Class WorksheetTypeFullDTO : Inherits WorksheetTypeHeaderDTO
    End Class

    Public Class WorksheetFullDTO : Inherits WorksheetHeaderDTO
        Public Property InfoCards As New List(Of InfoCardFullDTO)
    End Class

    Public Class PlateFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property InfoCards As New List(Of InfoCardFullDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property WorksheetType As WorksheetTypeService
        ReadOnly Property Worksheet As WorksheetService
        ReadOnly Property WorksheetInfoCards As WorksheetInfo
        ReadOnly Property Plate As PlateService
        ReadOnly Property PlateInfoCards As PlateInfo
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Private ReadOnly mEditedWorksheets As New Dictionary(Of Decimal, WorksheetFullDTO)
        Private ReadOnly mEditedPlates As New Dictionary(Of Decimal, PlateFullDTO)

        Public Function EditWorksheet(aId As Decimal?) As WorksheetFullDTO
            Dim lWorksheet As WorksheetFullDTO = Nothing
            If Not mEditedWorksheets.TryGetValue(CDec(If(aId, 0D)), lWorksheet) Then
                lWorksheet = Worksheet.GetFull(aId)
                Table(Of WorksheetFullDTO)().Save(lWorksheet)
                mEditedWorksheets(aId) = lWorksheet
            End If
            Return lWorksheet
        End Function

        Public Function EditPlate(aId As Decimal?) As PlateFullDTO
            Dim lPlate As PlateFullDTO = Nothing
            If Not mEditedPlates.TryGetValue(CDec(If(aId, 0D)), lPlate) Then
                lPlate = Plate.GetFull(aId)
                Table(Of PlateFullDTO)().Save(lPlate)
                mEditedPlates(aId) = lPlate
            End If
            Return lPlate
        End Function

        Public ReadOnly Property WorksheetType As WorksheetTypeService Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetType
            Get
                Return New WorksheetTypeService(Me)
            End Get
        End Property
        Public ReadOnly Property Worksheet As WorksheetService Implements Interfaces.Factory.IBusinessObjectFactory.Worksheet
            Get
                Return New WorksheetService(Me)
            End Get
        End Property
        Public ReadOnly Property WorksheetInfo As WorksheetInfo Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetInfoCards
            Get
                Return New WorksheetInfo(Me)
            End Get
        End Property
        Public ReadOnly Property Plate As PlateService Implements Interfaces.Factory.IBusinessObjectFactory.Plate
            Get
                Return New PlateService(Me)
            End Get
        End Property
        Public ReadOnly Property PlateInfo As PlateInfo Implements Interfaces.Factory.IBusinessObjectFactory.PlateInfoCards
            Get
                Return New PlateInfo(Me)
            End Get
        End Property
    End Class

    Public Class WorksheetTypeService
        Inherits VersionedTable(Of WorksheetTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
    End Class

    Public Class WorksheetService
        Inherits Table(Of WorksheetFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aId As Decimal?) As WorksheetFullDTO
            Dim lWorksheet = Samples.Copy(Of WorksheetFullDTO)(Find(aId))
            If lWorksheet Is Nothing Then Throw New BusinessException($"Worksheet {aId} does not exist.")
            Return lWorksheet
        End Function
    End Class

    Public Class WorksheetInfo
        Inherits Table(Of WorksheetFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
    End Class

    Public Class PlateService
        Inherits Table(Of PlateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aId As Decimal?) As PlateFullDTO
            Dim lPlate = Samples.Copy(Of PlateFullDTO)(Find(aId))
            If lPlate Is Nothing Then Throw New BusinessException($"Plate {aId} does not exist.")
            Return lPlate
        End Function
    End Class

    Public Class PlateInfo
        Inherits Table(Of PlateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
    End Class
End Namespace
