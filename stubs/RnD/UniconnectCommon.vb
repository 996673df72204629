' Stand-in for the RnD.Common types that Uniconnect uses: queue and integration enums, the integration object, the logging attribute, the task factory, the encoding detector and enum descriptions.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading.Tasks

Namespace RnD.Common.Enums
    Public Enum QueueType
        IntegrationCallQueue
    End Enum

    Public Enum IntegrationResponse
        OK
        NOK
    End Enum
End Namespace

Namespace RnD.Common.Model
    Public Class IntegrationObject
        Public Property ID As Decimal
        Public Property DatabaseName As String
        Public Property CustomFunctionName As String
        Public Property Data As String
    End Class
End Namespace

Namespace RnD.Common.Attributes
    <AttributeUsage(AttributeTargets.All)>
    Public Class CustomLoggingAttribute
        Inherits Attribute
    End Class
End Namespace

Namespace RnD.Common.TimeZone
    Partial Public Class TimeZoneId
        Public ReadOnly Property Value As String
            Get
                Return Id
            End Get
        End Property
    End Class
End Namespace

Namespace RnD.Common
    Public Module EnumExtensions
        <Extension>
        Public Function GetDescription(aValue As [Enum]) As String
            Dim lField = aValue.GetType().GetField(aValue.ToString())
            Return If(lField?.GetCustomAttributes(GetType(DescriptionAttribute), False).Cast(Of DescriptionAttribute)().FirstOrDefault()?.Description, aValue.ToString())
        End Function
    End Module
End Namespace

Namespace RnD.Common.Utilities
    Public Class ConcurrentTaskFactory
        Private Shared ReadOnly Factory As New TaskFactory(TaskCreationOptions.LongRunning, TaskContinuationOptions.None)
        Public Shared Function GetTaskFactory() As TaskFactory
            Return Factory
        End Function
    End Class

    Public Class EncodingDetector
        Public Shared Function GetContentAsUTF8(aContent As Byte()) As Byte()
            For Each lEncoding As Encoding In {New UTF32Encoding(False, True), New UTF32Encoding(True, True), Encoding.UTF8, Encoding.Unicode, Encoding.BigEndianUnicode}
                Dim lMark = lEncoding.GetPreamble()
                If aContent.Length >= lMark.Length AndAlso aContent.Take(lMark.Length).SequenceEqual(lMark) Then Return Encoding.UTF8.GetBytes(lEncoding.GetString(aContent, lMark.Length, aContent.Length - lMark.Length))
            Next
            Try
                Return Encoding.UTF8.GetBytes(New UTF8Encoding(False, True).GetString(aContent))
            Catch ex As DecoderFallbackException
                Return Encoding.UTF8.GetBytes(Encoding.GetEncoding(28591).GetString(aContent))
            End Try
        End Function
    End Class
End Namespace
