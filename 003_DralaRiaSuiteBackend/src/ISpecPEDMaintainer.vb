' Declares the service contract for running specification maintenance against a database.
Imports DralaRiaSuiteBackend
Imports System.ServiceModel

Namespace Global.RnDSuiteBackend
<ServiceContract()>
Public Interface ISpecPEDMaintainer

    <OperationContract()>
    Sub Execute(aDatabase As String)

End Interface
End Namespace
