' Stand-in for the LIMS custom-function types that Uniconnect runs (parsers, integration functions) and the integration service; the resolver is in B3CustomFunctions.vb.
Imports System.Configuration
Imports RnD.BusinessLayer.Interfaces.CustomFunctions
Imports RnD.Common.Exceptions
Imports RnD.Common.Model
Imports RnD.CustomFunctionTypes

Namespace RnD.CustomFunctionTypes
    Public Interface ICustomUniconnectFileParser
        Function Execute(aFileContent As String, aConnectionName As String, aFileName As String, aSourceFolderPath As String) As String
    End Interface

    Public Interface ICustomUniconnectFileParserEncoded
        Function Execute(aFileContent As Byte(), aConnectionName As String, aFileName As String, aSourceFolderPath As String) As String
    End Interface

    Public Interface ICustomIntegrationFunction
        Sub Execute(aIntegrationObject As IntegrationObject)
    End Interface
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Integration As IntegrationService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Integration As IntegrationService Implements Interfaces.Factory.IBusinessObjectFactory.Integration
            Get
                Return New IntegrationService(Me)
            End Get
        End Property
    End Class

    Public Class IntegrationService
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub

        Public Sub InvokeCustomFunction(aIntegrationObject As IntegrationObject)
            Dim lFunction = mUow.CustomFunctionResolver.GetCustomFunction(Of ICustomIntegrationFunction)(aIntegrationObject.CustomFunctionName)
            If lFunction Is Nothing Then Throw New BusinessException($"There is no integration custom function named <{aIntegrationObject.CustomFunctionName}>.")
            lFunction.Execute(aIntegrationObject)
        End Sub
    End Class
End Namespace
