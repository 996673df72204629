' Stand-in pieces that B2 (samples) declares the same way in B2Samples.vb: sample methods, method headers, SampleParameterMethods and the factory's EventManagerType. Drop this file when B2 is merged.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class MethodFullDTO
        Public Property Sample As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
        Public Property MethodId As Decimal?
        Public Property MethodNode As Decimal?
        Public Property ShortDescription As String
        Public Property ExecutionStartDate As Date?
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property Comment As String
    End Class

    Public Class MethodHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Sample As Decimal?
        Public Property MethodId As Decimal?
        Public Property MethodNode As Decimal?
        Public Property ShortDescription As String
        Public Property TransactionId As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property SampleParameterMethods As SampleParameterMethods
    End Interface

    Partial Public Interface IEventAwareObjectFactory
        Property EventManagerType As EventManagerType
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public Property EventManagerType As EventManagerType Implements Interfaces.Factory.IEventAwareObjectFactory.EventManagerType

        Public ReadOnly Property SampleParameterMethods As SampleParameterMethods Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameterMethods
            Get
                Return New SampleParameterMethods(Me)
            End Get
        End Property
    End Class

    Public Class SampleParameterMethods
        Inherits Table(Of MethodFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
    End Class
End Namespace
