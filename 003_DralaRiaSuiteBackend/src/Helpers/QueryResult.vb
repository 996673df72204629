Imports DralaRiaSuiteBackend
Imports System.Runtime.Serialization

Namespace Global.RnDSuiteBackend.Helpers
''' <summary>
''' Serialized by data contract, so only the two DataMember properties appear in the output.
''' TotalCount is set independently of Results, for example 20 items with a count of 500, and
''' nothing checks that the two agree.
''' </summary>
<DataContract> _
Public NotInheritable Class QueryResult
    <DataMember()> Public Property Results() As IEnumerable
        Get
            Return _Results
        End Get
        Set(value As IEnumerable)
            _Results = value
        End Set
    End Property

    <DataMember()>
    Public Property TotalCount() As Integer
        Get
            Return _TotalCount
        End Get
        Set(value As Integer)
            _TotalCount = value
        End Set
    End Property

    Public Sub New(aResults As IEnumerable, aTotalCount As Integer)
        Me.Results = aResults
        Me.TotalCount = aTotalCount
    End Sub

    Private _Results As IEnumerable
    Private _TotalCount As Integer
End Class
End Namespace
