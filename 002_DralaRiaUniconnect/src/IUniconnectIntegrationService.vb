' Declares the single WCF operation through which an integration object is submitted and answered
' with an integration response.
Imports System.ServiceModel

Imports RnD.Common.Enums
Imports RnD.Common.Services
Imports RnD.Common.Model

<ServiceContract(Namespace:="RnD.Uniconnect", Name:="UniconnectIntegrationService")>
Public Interface IUniconnectIntegrationService

    <OperationContract()>
    Function Execute(ByVal aIntegrationObject As IntegrationObject) As IntegrationResponse
End Interface
