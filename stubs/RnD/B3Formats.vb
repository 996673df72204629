' Stand-in for the LIMS business layer's value formatting: system formats (.NET numeric format strings), variable format ranges and look-up value lists.
Imports System.Globalization
Imports RnD.Common.Model

Namespace RnD.Common.Model
    Public Class FormatValueDTO
        Public Property DecimalValue As Decimal?
        Public Property StringValue As String
        Public Property Format As String
    End Class

    Public Class FormattedValueDTO
        Public Property DecimalValue As Decimal?
        Public Property StringValue As String
    End Class

    Public Class FormatDTO
        Public Property Id As Decimal?
        Public Property Format As String
        Public Property LowLimit As Decimal?
        Public Property HighLimit As Decimal?
    End Class

    Public Class LookUpDTO
        Public Property Id As Decimal?
        Public Property LookUpType As String
        Public Property Value As String
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property ValueFormatter As ValueFormatter
        ReadOnly Property SystemConfiguration As SystemConfiguration
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property ValueFormatter As ValueFormatter Implements Interfaces.Factory.IBusinessObjectFactory.ValueFormatter
            Get
                Return New ValueFormatter(Me)
            End Get
        End Property
        Public ReadOnly Property SystemConfiguration As SystemConfiguration Implements Interfaces.Factory.IBusinessObjectFactory.SystemConfiguration
            Get
                Return New SystemConfiguration(Me)
            End Get
        End Property
    End Class

    Public Class SystemSetting
        Public Property Id As String
        Public Property Value As String
    End Class

    Public Class SystemConfiguration
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public ReadOnly Property DefaultFormat As String
            Get
                Return mUow.Table(Of SystemSetting)().Find("DefaultFormat")?.Value
            End Get
        End Property
        Public Function GetAllVariableFormats(aCount As Decimal?) As List(Of FormatDTO)
            Dim lRanges = mUow.Table(Of FormatDTO)().All().OrderBy(Function(f) f.LowLimit)
            Return If(aCount.HasValue, lRanges.Take(CInt(aCount.Value)), lRanges).ToList()
        End Function
    End Class

    Public Class ValueFormatter
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public Function FormatResult(aDecimal As Decimal?, aString As String, aFormat As String) As FormattedValueDTO
            Dim lNumber As Decimal
            If Not aDecimal.HasValue AndAlso Decimal.TryParse(aString, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber) Then aDecimal = lNumber
            If Not aDecimal.HasValue Then Return New FormattedValueDTO With {.StringValue = aString}
            Dim lText = aDecimal.Value.ToString(If(aFormat, mUow.SystemConfiguration.DefaultFormat), CultureInfo.InvariantCulture)
            Return New FormattedValueDTO With {.StringValue = lText, .DecimalValue = If(Decimal.TryParse(lText, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber), lNumber, aDecimal)}
        End Function
        Public Function GetLookUpValues(aType As String) As List(Of LookUpDTO)
            Return mUow.Table(Of LookUpDTO)().All().Where(Function(l) l.LookUpType = aType).ToList()
        End Function
        Public Function GetLookUpValues() As List(Of LookUpDTO)
            Return mUow.Table(Of LookUpDTO)().All()
        End Function
    End Class
End Namespace
